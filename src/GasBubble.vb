' Tracks one body of gas in a liquid pipe network during filling or draining. The gas is stored as
' gas segments, each lying in one pipe between two ends, and each end is either at a pipe-end
' junction or at a moving gas/liquid interface. SolveNextGasMovement searches for the next bubble
' pressure at which the polytropic volume change balances interface and vent flow, storing
' interface velocities. UpdateTransientStep then moves copies of the segments by those velocities,
' drains or refills crossed junctions, reseeds pipe station flows and commits Next values into
' Current. When the drained junction set changes, disconnected segment groups are recorded for
' SplitGasBubble to turn into new bubbles.
Imports Impulse
Imports Common
''' <summary>
''' Whole-bubble gas state is one pressure, one density and one volume. Temperature stays at
''' Initial_GasTemperatureDEGR, which none of these methods change after construction; it is the
''' value BuildCheckpoint saves and split bubbles inherit.
''' </summary>
Friend Class GasBubble
    Private Property mvarBubble_ID As Integer
    ''' <summary>
    ''' Gas properties are fixed at construction, taken from TransientControl, a parent bubble or a
    ''' checkpoint, and read by the polytropic and vent-flow formulas.
    ''' </summary>
    Private Gas_MolecularWeight As Single
    Private Gas_IsentropicExpansionFactor As Single
    ''' <summary>
    ''' Polytropic index n, applied as the exponent 1/n when pressure changes are turned into
    ''' density and volume changes in UpdateNextGasProperties and GasVolumeResidual.
    ''' </summary>
    Private Gas_CompressionExpansionPolytropicIndex As Single
    ''' <summary>
    ''' Gas constant for the ideal-gas relation density = pressure / (constant × temperature), with
    ''' pressure in psia and temperature in degrees Rankine.
    ''' CalculateInitialThermophysicalInformation derives it from the molecular weight alone.
    ''' </summary>
    Private Gas_SpecificGasConstant As Single
    ''' <summary>
    ''' Pressure ratio below which ComputeVentedVolumeFlowEffect uses the choked vent-flow formula
    ''' instead of the ratio-dependent one.
    ''' </summary>
    Private Gas_CriticalPressureRatio As Single
    ''' <summary>
    ''' Starting state, filled by a constructor and copied into both Current and Next by
    ''' TransferInitialGasConditionsToCurrent. Of these, the checkpoint constructor restores only
    ''' the temperature.
    ''' </summary>
    Private Initial_GasPressurePSIA As Single
    Private Initial_GasTemperatureDEGR As Single
    Private Initial_GasDensityLBM_FT3 As Single
    Private Initial_GasVolumeFT3 As Single
    ''' <summary>
    ''' Current values belong to the last committed step, and Next values are what
    ''' SolveNextGasMovement produced for the step in progress. TransferNextGasConditionsToCurrent
    ''' copies pressure and density across and recomputes volume from the moved segments.
    ''' </summary>
    Public Current_GasPressurePSIA As Single
    Public Next_GasPressurePSIA As Single
    Public Current_GasDensityLBM_FT3 As Single
    Public Next_GasDensityLBM_FT3 As Single
    Public Current_GasVolumeFT3 As Single
    Public Next_GasVolumeFT3 As Single
    ''' <summary>
    ''' Segments currently making up the bubble. At each commit the list object is replaced rather
    ''' than edited. Its order matters, because UpdatePipeStationsFromNewGasSegments pairs it entry
    ''' by entry with the moved copies built from it.
    ''' </summary>
    Private List_WorkingGasSegments As New List(Of GasBubble.GasSegment)
    ''' <summary>
    ''' Indices of the junctions the gas reaches. UpdateDrainedJunctionList returns this list sorted
    ''' ascending, and a change in its contents between steps is what triggers the split check.
    ''' </summary>
    Private List_WorkingDrainedJunctions As New List(Of Integer)
    ''' <summary>
    ''' Groups of segments waiting to become separate bubbles. GasBubbleSplitCheck writes them only
    ''' when it finds more than one group, and SplitGasBubble empties them.
    ''' </summary>
    Private List_SplitGasSegments As New List(Of List(Of GasSegment))
    ReadOnly Property Bubble_ID As Integer
        Get
            Return mvarBubble_ID
        End Get
    End Property
    ''' <summary>
    ''' Valid SegNum values for GetGasSegInfoForOutFile run from 0 to this count minus one.
    ''' </summary>
    Friend ReadOnly Property NumGasSegments As Integer
        Get
            Return List_WorkingGasSegments.Count
        End Get
    End Property
    ''' <summary>
    ''' Fills GasSegInfo with five values for one segment: pipe number, upstream interface length
    ''' and velocity, then downstream interface length and velocity, using the 0 and -1 junction
    ''' codes of GetInterfaceInfo. An out-of-range SegNum leaves the caller's list as it was, and
    ''' any exception is caught and dropped.
    ''' </summary>
    Friend Sub GetGasSegInfoForOutFile(ByVal SegNum As Integer, ByRef GasSegInfo As List(Of Single))
        Dim GasLength As Single
        Dim Velocity As Single
        Try
            If SegNum >= 0 AndAlso SegNum < List_WorkingGasSegments.Count Then
                ' A fresh list is created on each call, so nothing from the caller's earlier list
                ' is kept.
                GasSegInfo = New List(Of Single)
                With List_WorkingGasSegments(SegNum)
                    GasSegInfo.Add(PipeObj(.PipeIndex).Number)
                    ' Argument 1 picks the upstream interface, and the second call with 2 picks
                    ' the downstream one, reusing the same two locals.
                    .GetInterfaceInfo(1, GasLength, Velocity)
                    GasSegInfo.Add(GasLength)
                    GasSegInfo.Add(Velocity)

                    .GetInterfaceInfo(2, GasLength, Velocity)
                    GasSegInfo.Add(GasLength)
                    GasSegInfo.Add(Velocity)
                End With
            End If
        Catch ex As Exception
        Finally
        End Try
    End Sub

#Region "Sub Classes"
    ''' <summary>
    ''' One stretch of gas in one pipe. An end flagged as connected means the gas reaches that pipe
    ''' end. Otherwise that end's GasInterface gives the interface position, measured in feet from
    ''' the pipe's upstream end, and its station.
    ''' </summary>
    Friend Class GasSegment
        ''' <summary>
        ''' Zero means no ID yet, and AddGasSegmentToList replaces it. IDs identify segments in the
        ''' crossing maps, in CrossedJunctionUpdate and in the split check, so they need to be
        ''' unique within one bubble.
        ''' </summary>
        Private _GasSegmentID As Integer
        Private _PipeIndex As Integer
        Private _UpstreamConnectedToJct As Boolean
        ''' <summary>
        ''' Junction indices are kept even for ends that are not connected, because
        ''' GetCrossedJunctionIndices and the crossing code report them when an interface runs off
        ''' that end.
        ''' </summary>
        Private _UpstreamJctIndex As Integer
        Private _DownstreamConnectedToJct As Boolean
        Private _DownstreamJctIndex As Integer
        ''' <summary>
        ''' The upstream interface is built with LiquidUpstream True: liquid lies behind it and gas
        ''' ahead toward the downstream end. The downstream interface is built with False. That flag
        ''' decides floor or ceiling station rounding when the interface moves.
        ''' </summary>
        Public GasInterface_Upstream As GasBubble.GasInterface
        Public GasInterface_Downstream As GasBubble.GasInterface

#Region "Gas Segment Initialization"
        ''' <summary>
        ''' Builds a segment from the values GetInterfaceInfo reports: an upstream location of
        ''' exactly 0, or a downstream location below 0, means that end is at a junction. Junction
        ''' indices and the segment ID stay at 0 here.
        ''' </summary>
        Public Sub New(ByRef SegmentPipeIndex As Integer,
                          ByRef UpstreamInterfaceLocation As Single,
                          ByRef UpstreamInterfaceVelocity As Single,
                          ByRef DownstreamInterfaceLocation As Single,
                          ByRef DownstreamInterfaceVelocity As Single)
            PipeIndex = SegmentPipeIndex
            GasInterface_Upstream = New GasBubble.GasInterface(Me, True)
            GasInterface_Downstream = New GasBubble.GasInterface(Me, False)

            If UpstreamInterfaceLocation = 0 Then
                _UpstreamConnectedToJct = True
            Else
                _UpstreamConnectedToJct = False
                Call SetUpstreamGasInterfaceProperties(UpstreamInterfaceLocation)
                ' Assigned after the properties call, because that call's optional velocity
                ' defaults to 0 and would otherwise leave the interface stationary.
                GasInterface_Upstream.PreviousVelocityFPS = UpstreamInterfaceVelocity
            End If

            ' The downstream test is "below 0", not "equal to 0", so a downstream location of 0
            ' still builds an interface at the pipe start.
            If DownstreamInterfaceLocation < 0 Then
                _DownstreamConnectedToJct = True
            Else
                _DownstreamConnectedToJct = False
                Call SetDownstreamGasInterfaceProperties(DownstreamInterfaceLocation)
                GasInterface_Downstream.PreviousVelocityFPS = DownstreamInterfaceVelocity
            End If
        End Sub

        ''' <summary>
        ''' Main constructor. An interface position is applied only when its location is strictly
        ''' positive. Both the default -1 and an explicit 0 leave that interface at LocationFeet 0,
        ''' Station 0 and velocity 0; this is how the shuttle-valve cases place an unconnected
        ''' upstream interface at the pipe start.
        ''' </summary>
        Public Sub New(ByVal CurrentPipeIndex As Integer,
                       ByVal IsUpstreamJctConnected As Boolean,
                       ByVal CurrentUpstreamJctIndex As Integer,
                       ByVal IsDownstreamJctConnected As Boolean,
                       ByVal CurrentDownstreamJctIndex As Integer,
                       Optional ByVal UpstreamInterfaceLocation As Double = -1,
                       Optional ByVal DownstreamInterfaceLocation As Double = -1,
                       Optional ByVal UpstreamInterfaceVelocity As Double = 0,
                       Optional ByVal DownstreamInterfaceVelocity As Double = 0,
                       Optional ByVal SegmentID As Integer = 0)
            ' Any exception is caught and not rethrown, so a failing setup returns a segment with
            ' only the fields set so far.
            Try
                _GasSegmentID = SegmentID
                PipeIndex = CurrentPipeIndex
                UpstreamConnectedToJct = IsUpstreamJctConnected
                UpstreamJctIndex = CurrentUpstreamJctIndex
                DownstreamConnectedToJct = IsDownstreamJctConnected
                DownstreamJctIndex = CurrentDownstreamJctIndex
                GasInterface_Upstream = New GasBubble.GasInterface(Me, True)
                GasInterface_Downstream = New GasBubble.GasInterface(Me, False)

                ' The velocity is passed through so the interface starts moving at the given rate
                ' instead of the default 0.
                If UpstreamInterfaceLocation > 0 Then
                    Call SetUpstreamGasInterfaceProperties(UpstreamInterfaceLocation, UpstreamInterfaceVelocity)
                End If
                If DownstreamInterfaceLocation > 0 Then
                    Call SetDownstreamGasInterfaceProperties(DownstreamInterfaceLocation, DownstreamInterfaceVelocity)
                End If
            Catch ex As Exception
            Finally
            End Try
        End Sub

        ''' <summary>
        ''' Copy constructor. It makes new GasInterface objects, so moving the copy's interfaces
        ''' leaves the original's positions untouched; UpdateTransientStep relies on this when it
        ''' compares old and new stations. The copied interfaces still name the original segment as
        ''' ParentGasSegment, but both lie in the same pipe.
        ''' </summary>
        Public Sub New(ByVal GasSegment_Existing As GasBubble.GasSegment)
            Try
                With GasSegment_Existing
                    _GasSegmentID = .GasSegmentID
                    PipeIndex = .PipeIndex
                    UpstreamConnectedToJct = .UpstreamConnectedToJct
                    UpstreamJctIndex = .UpstreamJctIndex
                    DownstreamConnectedToJct = .DownstreamConnectedToJct
                    DownstreamJctIndex = .DownstreamJctIndex
                    GasInterface_Upstream = New GasInterface(.GasInterface_Upstream)
                    GasInterface_Downstream = New GasInterface(.GasInterface_Downstream)
                End With
            Catch ex As Exception
            Finally
            End Try
        End Sub

        ''' <summary>
        ''' Restores a segment from a checkpoint. Unlike the copy constructor, the restored
        ''' interfaces take this new segment as their parent.
        ''' </summary>
        Public Sub New(ByVal GasSegment_Checkpoint As Checkpoint.CheckpointGasSegment)
            Try
                With GasSegment_Checkpoint
                    _GasSegmentID = .mvarGasSegmentID
                    PipeIndex = .mvarPipeIndex
                    UpstreamConnectedToJct = .mvarUpstreamConnectedToJunction
                    UpstreamJctIndex = .mvarUpstreamJctIndex
                    DownstreamConnectedToJct = .mvarDownstreamConnectedToJunction
                    DownstreamJctIndex = .mvarDownstreamJctIndex
                    GasInterface_Upstream = New GasBubble.GasInterface(Me, .mvarUpstreamGasInterface)
                    GasInterface_Downstream = New GasBubble.GasInterface(Me, .mvarDownstreamGasInterface)
                End With
            Catch ex As Exception
            Finally
            End Try
        End Sub
#End Region

#Region "Reference Functions"
        Public Property GasSegmentID As Integer
            Get
                Return _GasSegmentID
            End Get
            Set(ByVal value As Integer)
                _GasSegmentID = value
            End Set
        End Property

        ''' <summary>
        ''' When true, the matching interface's LocationFeet and Station are skipped by the solver,
        ''' or replaced by the pipe end in volume, station-list and output code.
        ''' </summary>
        Public Property UpstreamConnectedToJct As Boolean
            Get
                Return _UpstreamConnectedToJct
            End Get
            Set(ByVal value As Boolean)
                _UpstreamConnectedToJct = value
            End Set
        End Property

        Public Property DownstreamConnectedToJct As Boolean
            Get
                Return _DownstreamConnectedToJct
            End Get
            Set(ByVal value As Boolean)
                _DownstreamConnectedToJct = value
            End Set
        End Property

        Public Property UpstreamJctIndex As Integer
            Get
                Return _UpstreamJctIndex
            End Get
            Set(ByVal value As Integer)
                _UpstreamJctIndex = value
            End Set
        End Property

        Public Property DownstreamJctIndex As Integer
            Get
                Return _DownstreamJctIndex
            End Get
            Set(ByVal value As Integer)
                _DownstreamJctIndex = value
            End Set
        End Property

        ''' <summary>
        ''' Index into PipeObj. Each GasInterface reads its pipe through its parent segment's value.
        ''' </summary>
        Public Property PipeIndex As Integer
            Get
                Return _PipeIndex
            End Get
            Set(ByVal value As Integer)
                _PipeIndex = value
            End Set
        End Property

        ''' <summary>
        ''' Location 1 selects the upstream interface; any other value selects the downstream one. A
        ''' connected upstream end reports length 0 and a connected downstream end reports -1, the
        ''' codes the ByRef constructor reads back. Velocity is reported even for connected ends.
        ''' </summary>
        Friend Sub GetInterfaceInfo(ByVal Location As Integer, ByRef Length As Single, ByRef Velocity As Single)
            If Location = 1 Then
                If _UpstreamConnectedToJct Then
                    Length = 0
                Else
                    Length = GasInterface_Upstream.LocationFeet
                End If
                Velocity = GasInterface_Upstream.PreviousVelocityFPS
            Else
                If _DownstreamConnectedToJct Then
                    Length = -1
                Else
                    Length = GasInterface_Downstream.LocationFeet
                End If
                Velocity = GasInterface_Downstream.PreviousVelocityFPS
            End If
        End Sub

        ''' <summary>
        ''' Upstream interfaces round down to a station. With a 100 ft pipe in 10 sections of 10 ft,
        ''' a location of 37 ft gives Station 3, the last liquid-side station behind the interface.
        ''' </summary>
        Friend Sub SetUpstreamGasInterfaceProperties(ByVal LocationFeet As Double, Optional ByVal VelocityFPS As Double = 0)
            Dim CurrentStation As Integer
            CurrentStation = CInt(Math.Floor(LocationFeet / (PipeObj(PipeIndex).LengthTotalFeet / PipeObj(PipeIndex).NSections)))
            GasInterface_Upstream.SetGasInterfaceProperties(LocationFeet, CurrentStation, VelocityFPS)
        End Sub

        ''' <summary>
        ''' Downstream interfaces round up, so the same 37 ft location gives Station 4. A location
        ''' exactly on a station, such as 40 ft, gives 4 with either rounding.
        ''' </summary>
        Friend Sub SetDownstreamGasInterfaceProperties(ByVal LocationFeet As Double, Optional ByVal VelocityFPS As Double = 0)
            Dim CurrentStation As Integer
            CurrentStation = CInt(Math.Ceiling(LocationFeet / (PipeObj(PipeIndex).LengthTotalFeet / PipeObj(PipeIndex).NSections)))
            GasInterface_Downstream.SetGasInterfaceProperties(LocationFeet, CurrentStation, VelocityFPS)
        End Sub

#End Region

#Region "Gas Segment Update"

        ''' <summary>
        ''' Moves one interface of this segment forward by one time step. Position and velocity are
        ''' read from GasInterface_Old, and the result is written into this segment's interface on
        ''' the side named by the old interface's LiquidUpstream flag.
        ''' </summary>
        Public Sub UpdateInterfaceLocation(ByVal GasInterface_Old As GasBubble.GasInterface)
            Dim NewInterfaceLocation As Double
            Dim NewStation As Integer

            ' Explicit step: an interface at 37 ft moving at 2 ft/s with a 0.5 s time step lands
            ' at 38 ft. Negative velocities move the interface toward the pipe's upstream end.
            NewInterfaceLocation = GasInterface_Old.LocationFeet + GasInterface_Old.PreviousVelocityFPS * SectioningData.TimeStep

            If GasInterface_Old.LiquidUpstream Then
                ' Uses the same floor and ceiling rounding as the two Set…GasInterfaceProperties
                ' methods, and the velocity carries over unchanged. Positions at or past a pipe
                ' end give the end station or beyond, which GetCrossedJunctionIndices reads as
                ' crossings.
                NewStation = CInt(Math.Floor(NewInterfaceLocation / (PipeObj(GasInterface_Old.PipeIndex).LengthTotalFeet / PipeObj(GasInterface_Old.PipeIndex).NSections)))
                GasInterface_Upstream.SetGasInterfaceProperties(NewInterfaceLocation, NewStation, GasInterface_Old.PreviousVelocityFPS)
            Else
                NewStation = CInt(Math.Ceiling(NewInterfaceLocation / (PipeObj(GasInterface_Old.PipeIndex).LengthTotalFeet / PipeObj(GasInterface_Old.PipeIndex).NSections)))
                GasInterface_Downstream.SetGasInterfaceProperties(NewInterfaceLocation, NewStation, GasInterface_Old.PreviousVelocityFPS)
            End If

        End Sub

        ''' <summary>
        ''' Returns the junction each free interface has reached, or -1 for none, as (upstream
        ''' interface, downstream interface). With 10 sections of 10 ft, an upstream interface at
        ''' 100.5 ft rounds to Station 10 and reports the downstream junction. At -0.5 ft it rounds
        ''' to -1 and reports the upstream junction. A downstream interface at -0.5 ft rounds up to
        ''' 0 and reports the upstream junction.
        ''' </summary>
        Friend Function GetCrossedJunctionIndices() As ValueTuple(Of Integer, Integer)
            Dim UpstreamJctCrossed As Integer = -1
            Dim DownstreamJctCrossed As Integer = -1
            If Not _UpstreamConnectedToJct Then
                ' An upstream interface reaching the last station means the liquid behind it has
                ' reached the far end of the pipe, so the crossed junction is the downstream one.
                If GasInterface_Upstream.Station = PipeObj(PipeIndex).NSections Then
                    UpstreamJctCrossed = DownstreamJctIndex
                ElseIf GasInterface_Upstream.Station < 0 Then
                    UpstreamJctCrossed = UpstreamJctIndex
                End If
            End If
            If Not _DownstreamConnectedToJct Then
                ' Mirror case: gas pushed past the downstream end crosses the downstream junction.
                ' A downstream interface reaching station 0 means liquid has reached the pipe's
                ' upstream end.
                If GasInterface_Downstream.Station > PipeObj(PipeIndex).NSections Then
                    DownstreamJctCrossed = DownstreamJctIndex
                ElseIf GasInterface_Downstream.Station = 0 Then
                    DownstreamJctCrossed = UpstreamJctIndex
                End If
            End If
            Return (UpstreamJctCrossed, DownstreamJctCrossed)
        End Function

        ''' <summary>
        ''' Saves the fields the checkpoint constructor reads back, including both interfaces.
        ''' </summary>
        Public Function BuildCheckpoint() As Checkpoint.CheckpointGasSegment
            Dim ReturnCheckpoint As New Checkpoint.CheckpointGasSegment
            With ReturnCheckpoint
                .mvarGasSegmentID = GasSegmentID
                .mvarPipeIndex = PipeIndex
                .mvarUpstreamJctIndex = UpstreamJctIndex
                .mvarDownstreamJctIndex = DownstreamJctIndex
                .mvarUpstreamConnectedToJunction = UpstreamConnectedToJct
                .mvarDownstreamConnectedToJunction = DownstreamConnectedToJct
                .mvarUpstreamGasInterface = GasInterface_Upstream.BuildCheckpoint()
                .mvarDownstreamGasInterface = GasInterface_Downstream.BuildCheckpoint()
            End With
            Return ReturnCheckpoint
        End Function
#End Region
    End Class

    ''' <summary>
    ''' A gas/liquid boundary inside a pipe. It holds the position in feet from the pipe's upstream
    ''' end, the station that position rounds to, and the velocity used for the next move.
    ''' </summary>
    Friend Class GasInterface
        ''' <summary>
        ''' True for a segment's upstream interface and false for its downstream interface. It
        ''' selects floor or ceiling station rounding, and which neighbouring station
        ''' InitializeNewPipeStation seeds.
        ''' </summary>
        Private _LiquidUpstream As Boolean
        Private _LocationFeet As Double
        Private _Station As Integer
        ''' <summary>
        ''' Used only to look up the pipe index.
        ''' </summary>
        Private ParentGasSegment As GasBubble.GasSegment
        ''' <summary>
        ''' Positive values move the interface toward the pipe's downstream end.
        ''' Compute_NetVolumeInterfaceMovement overwrites it on every residual evaluation, and
        ''' UpdateInterfaceLocation then moves the interface by it.
        ''' </summary>
        Private _PreviousVelocityFPS As Single

#Region "Gas Interface Initialization"

        Public Property LiquidUpstream() As Boolean
            Get
                Return _LiquidUpstream
            End Get
            Set(ByVal value As Boolean)
                _LiquidUpstream = value
            End Set
        End Property

        Public Property PreviousVelocityFPS() As Single
            Get
                Return _PreviousVelocityFPS
            End Get
            Set(ByVal value As Single)
                _PreviousVelocityFPS = value
            End Set
        End Property

        Public Property LocationFeet() As Double
            Get
                Return _LocationFeet
            End Get
            Set(ByVal value As Double)
                _LocationFeet = value
            End Set
        End Property

        Public Property Station() As Integer
            Get
                Return _Station
            End Get
            Set(ByVal value As Integer)
                _Station = value
            End Set
        End Property

        Public ReadOnly Property PipeIndex As Integer
            Get
                Return ParentGasSegment.PipeIndex
            End Get
        End Property

        ''' <summary>
        ''' New interface with position and station left at 0 and zero velocity. The owning segment
        ''' sets the position afterwards when that end is not at a junction.
        ''' </summary>
        Public Sub New(ByVal GasSegment_Parent As GasBubble.GasSegment, ByVal LiquidUpstreamGasDownstream As Boolean)
            Try
                ParentGasSegment = GasSegment_Parent
                LiquidUpstream = LiquidUpstreamGasDownstream
                PreviousVelocityFPS = 0
            Catch ex As Exception
            Finally
            End Try
        End Sub

        ''' <summary>
        ''' Field-by-field copy, including the parent reference, so the copy reports the same pipe
        ''' as the original.
        ''' </summary>
        Public Sub New(ByVal GasInterface_Existing As GasBubble.GasInterface)
            Try
                With GasInterface_Existing
                    ParentGasSegment = .ParentGasSegment
                    LiquidUpstream = .LiquidUpstream
                    PreviousVelocityFPS = .PreviousVelocityFPS
                    Station = .Station
                    LocationFeet = .LocationFeet
                End With
            Catch ex As Exception
            Finally
            End Try
        End Sub

        ''' <summary>
        ''' Restores an interface from checkpoint data and attaches it to the given segment.
        ''' </summary>
        Public Sub New(ByVal GasSegment_Parent As GasBubble.GasSegment, ByVal GasInterface_Checkpoint As Checkpoint.CheckpointGasInterface)
            Try
                With GasInterface_Checkpoint
                    ParentGasSegment = GasSegment_Parent
                    LiquidUpstream = .mvarLiquidUpstream
                    PreviousVelocityFPS = .mvarPreviousVelocityFPS
                    Station = .mvarStationNumber
                    LocationFeet = .mvarLocationFeet
                End With
            Catch ex As Exception
            Finally
            End Try
        End Sub
#End Region

        ''' <summary>
        ''' Station is not derived here: callers round the location with floor or ceiling first and
        ''' pass both. Leaving out the velocity resets it to 0.
        ''' </summary>
        Public Sub SetGasInterfaceProperties(ByVal CurrentLocationFeet As Double,
                                            ByVal CurrentStation As Integer,
                                            Optional ByVal CurrentVelocityFPS As Single = 0)
            Station = CurrentStation
            LocationFeet = CurrentLocationFeet
            PreviousVelocityFPS = CurrentVelocityFPS
        End Sub

        ''' <summary>
        ''' Captures the four values the checkpoint constructor restores.
        ''' </summary>
        Public Function BuildCheckpoint() As Checkpoint.CheckpointGasInterface
            Dim ReturnCheckpoint As New Checkpoint.CheckpointGasInterface
            With ReturnCheckpoint
                .mvarLiquidUpstream = LiquidUpstream
                .mvarLocationFeet = LocationFeet
                .mvarStationNumber = Station
                .mvarPreviousVelocityFPS = PreviousVelocityFPS
            End With
            Return ReturnCheckpoint
        End Function
    End Class

    ''' <summary>
    ''' Raised by CrossedJunctionUpdate when gas reaches a liquid-filled junction with more than two
    ''' pipes while another pipe still sends liquid into that junction.
    ''' </summary>
    Public Class FillDrainTwoPhaseException
        Inherits Exception

        ''' <summary>
        ''' JctIndex and the two pipe lists are set only by the four-argument constructor. The
        ''' reporting methods below index JctObj and iterate these lists, so they need an exception
        ''' built that way.
        ''' </summary>
        ReadOnly Property JctIndex As Integer
        ReadOnly Property GasPipeList As List(Of Integer)
        ReadOnly Property LiquidPipeList As List(Of Integer)

        Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub

        Sub New(ByVal message As String, ByVal _jctIndex As Integer, ByVal _gasPipeList As List(Of Integer), ByVal _liquidPipeList As List(Of Integer))
            MyBase.New(message)
            Me.JctIndex = _jctIndex
            Me.GasPipeList = _gasPipeList
            Me.LiquidPipeList = _liquidPipeList
        End Sub

        ''' <summary>
        ''' Writes, in order: a blank line, a heading naming the junction, one line per gas pipe,
        ''' one line per liquid pipe, and a closing blank line.
        ''' </summary>
        Public Sub AddExceptionMessageToIterateForm()
            Dim Message As String = ""
            Call AddMessageToIterateForm(Message)
            Message = "Junction " & "J" & JctObj(Me.JctIndex).Number.ToString & " encountered simultaneous gas and liquid inflow via Pipes:"
            Call AddMessageToIterateForm(Message)
            For Each GasPipe As Integer In Me.GasPipeList
                Message = "P" & PipeObj(GasPipe).Number & ": Gas Inflow"
                Call AddMessageToIterateForm(Message)
            Next
            For Each LiqPipe As Integer In Me.LiquidPipeList
                Message = "P" & PipeObj(LiqPipe).Number & ": Liquid Inflow"
                Call AddMessageToIterateForm(Message)
            Next
            Message = ""
            Call AddMessageToIterateForm(Message)
        End Sub

        ''' <summary>
        ''' Sends the junction label followed by every pipe in ascending index order, each prefixed
        ''' "Gas" or "Liquid", as one message of the filling/draining two-phase type.
        ''' </summary>
        Public Sub AddExceptionMessagetoMessageManager()
            Dim messageString As New List(Of String)
            Dim GasOrLiquid As String
            messageString.Add("J" & JctObj(Me.JctIndex).Number.ToString)
            ' Concat keeps duplicates, so a pipe in both lists would appear twice, and the
            ' Contains test labels it "Gas" both times.
            Dim All_Pipes = Me.GasPipeList.Concat(Me.LiquidPipeList).OrderBy(Function(x) x).ToList
            For Each pipe In All_Pipes
                If Me.GasPipeList.Contains(pipe) Then
                    GasOrLiquid = "Gas "
                Else
                    GasOrLiquid = "Liquid "
                End If
                messageString.Add(GasOrLiquid + "P" & PipeObj(pipe).Number.ToString)
            Next
            MessageManager.addMessage(MessageMgr.messageTypeEnum.FillingDrainingTwoPhaseCondition, messageString)
        End Sub
    End Class
#End Region

#Region "Initialization Functions"

#Region "Constructors"

    ''' <summary>
    ''' Builds a bubble from segments alone. IDs of 0 are filled in, but gas properties, pressures
    ''' and the drained junction list stay at their defaults.
    ''' </summary>
    Public Sub New(ByVal GasBubbleID As Integer, ByVal List_GasSegment As List(Of GasBubble.GasSegment))
        Try
            mvarBubble_ID = GasBubbleID
            For Each GasSegment As GasBubble.GasSegment In List_GasSegment
                AddGasSegmentToList(List_WorkingGasSegments, GasSegment)
            Next
        Catch ex As Exception
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' New bubble for a set of initially gas-filled or partly filled pipes. The order matters:
    ''' pressure and temperature must be set before density is derived, segments must exist before
    ''' volume is summed, and Current pressure must be set before drained junctions record it.
    ''' </summary>
    Public Sub New(ByVal GasBubbleID As Integer, ByVal List_InitialPipeIndex As List(Of Integer))
        Try
            mvarBubble_ID = GasBubbleID
            Gas_MolecularWeight = TransientControl.FillingGasMolecularWeight
            Gas_IsentropicExpansionFactor = TransientControl.FillingGasIsentropicExpansionFactor
            Gas_CompressionExpansionPolytropicIndex = TransientControl.FillingGasPolytropicConstant
            ' Pressure and temperature come from the first listed pipe's settings and apply to the
            ' whole bubble. An empty list raises an exception here, which the Catch below drops.
            Call InitializeGasConditions(List_InitialPipeIndex(0))

            Call InitializeGasSegments(List_InitialPipeIndex)
            Call CalculateInitialThermophysicalInformation()
            Call TransferInitialGasConditionsToCurrent()
            Call SetDrainedJunctionStatus()
        Catch ex As Exception
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Child bubble for one group of segments split from GasBubble_Parent. It starts at the
    ''' parent's current pressure and keeps the parent's segment IDs.
    ''' </summary>
    Public Sub New(ByVal GasBubbleID As Integer, ByVal List_Split_GasSegments As List(Of GasBubble.GasSegment), ByVal GasBubble_Parent As GasBubble)
        Try
            mvarBubble_ID = GasBubbleID
            ' Copies the gas constants instead of recalculating them, then derives density from
            ' the parent's pressure and temperature.
            Call InitializeGasBubbleConditions(GasBubble_Parent)
            ' Segment objects are taken over as given, and the drained junctions are gathered from
            ' their connected pipe ends.
            Call InitializeGasSegments(List_Split_GasSegments)
            Call TransferInitialGasConditionsToCurrent()
            ' Marks the child's drained junctions with the inherited pressure.
            Call SetDrainedJunctionStatus()
        Catch ex As Exception
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Bubble formed at an air valve junction that has just drained. Its pressure and temperature
    ''' come from the air valve, its volume comes from the valve's gas volume, and one segment is
    ''' created in each pipe at the junction.
    ''' </summary>
    Public Sub New(ByVal GasBubbleID As Integer, ByVal NewDrainedAirValveIndex As Integer)
        Try
            mvarBubble_ID = GasBubbleID
            Gas_MolecularWeight = TransientControl.FillingGasMolecularWeight
            Gas_IsentropicExpansionFactor = TransientControl.FillingGasIsentropicExpansionFactor
            Gas_CompressionExpansionPolytropicIndex = TransientControl.FillingGasPolytropicConstant
            Initial_GasPressurePSIA = JctObj(NewDrainedAirValveIndex).JAirValve.GasPressure
            Initial_GasTemperatureDEGR = JctObj(NewDrainedAirValveIndex).JAirValve.GasTemperature
            ' Must run before TransferInitialGasConditionsToCurrent, which copies the density
            ' computed here.
            Call CalculateInitialThermophysicalInformation()
            Call InitializeGasSegments(NewDrainedAirValveIndex)
            Call TransferInitialGasConditionsToCurrent()
            Call SetDrainedJunctionStatus()
        Catch ex As Exception
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Restores a bubble from a checkpoint. Unlike the other constructors it has no Try block, so a
    ''' failure reaches the caller.
    ''' </summary>
    Public Sub New(ByVal GasBubble_Checkpoint As Checkpoint.CheckpointGasBubble)
        With GasBubble_Checkpoint
            mvarBubble_ID = .mvarBubbleID
            Gas_MolecularWeight = .mvarGasMolecularWeight
            Gas_IsentropicExpansionFactor = .mvarGasIsentropicExpansionFactor
            Gas_CompressionExpansionPolytropicIndex = .mvarGasCompressionExpansionPolytropicIndex
            Gas_SpecificGasConstant = .mvarGasSpecificGasConstant
            Gas_CriticalPressureRatio = .mvarGasCriticalPressureRatio
            Initial_GasTemperatureDEGR = .mvarGasTemperatureDEGR

            ' Segments keep their checkpointed IDs, and the drained junction list is filled from
            ' the checkpoint's list.
            Call InitializeGasSegments(.mvarGasSegmentList, .mvarDrainedJunctionsList)
            ' Only Next values are restored, matching what BuildCheckpoint saved. Current values,
            ' the initial pressure and the initial density are not set here, and junction flags
            ' are not re-marked.
            Next_GasPressurePSIA = .mvarGasPressurePSIA
            Next_GasDensityLBM_FT3 = .mvarGasDensityLBM_FT3
            Next_GasVolumeFT3 = CalculateGasBubbleVolume()
        End With
    End Sub

#End Region

    ''' <summary>
    ''' True once the bubble has no segments left, as happens when CrossedJunctionUpdate closes all
    ''' of them.
    ''' </summary>
    Public Function BubbleReadyForCleanup() As Boolean
        If List_WorkingGasSegments.Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Matches on pipe index only, so any segment in the pipe counts.
    ''' </summary>
    Friend Function PipeExistsInBubble(ByVal PipeIndex As Integer) As Boolean
        Return List_WorkingGasSegments.Any(Function(x) x.PipeIndex = PipeIndex)
    End Function

    Friend Function RetrieveGasSegmentsForPipeIndex(ByVal PipeIndex As Integer) As List(Of GasSegment)
        Return List_WorkingGasSegments.Where(Function(x) x.PipeIndex = PipeIndex).ToList
    End Function

    ''' <summary>
    ''' Lists the pipe stations lying inside the gas. A connected end contributes the end station
    ''' itself, while an interface end stops one station short of its interface's station. With 10
    ''' sections, an upstream interface at Station 3 and a connected downstream end give stations 4
    ''' to 10. With the downstream interface at Station 9 instead, the result is 4 to 8.
    ''' </summary>
    Friend Function GetGasSectionListForPipe(ByVal PipeIndex As Integer) As List(Of Integer)
        Dim ReturnList As New List(Of Integer)
        Dim MinStation As Integer
        Dim MaxStation As Integer
        Dim GasSegmentList As List(Of GasSegment)
        GasSegmentList = RetrieveGasSegmentsForPipeIndex(PipeIndex)
        For Each GasSegment As GasBubble.GasSegment In GasSegmentList
            If GasSegment.UpstreamConnectedToJct Then
                MinStation = 0
            Else
                MinStation = GasSegment.GasInterface_Upstream.Station + 1
            End If
            If GasSegment.DownstreamConnectedToJct Then
                MaxStation = PipeObj(PipeIndex).NSections
            Else
                MaxStation = GasSegment.GasInterface_Downstream.Station - 1
            End If
            ' If the two interfaces sit in neighbouring stations, for example at 37 ft and 38 ft,
            ' MinStation exceeds MaxStation and the segment adds nothing.
            For nSec As Integer = MinStation To MaxStation
                ReturnList.Add(nSec)
            Next
        Next
        ' Sorted ascending; stations from different segments of the same pipe are merged without
        ' removing repeats.
        Return ReturnList.OrderBy(Function(nSec) nSec).ToList
    End Function

    ''' <summary>
    ''' True when GasSectionIndex is the first gas station after an upstream interface
    ''' (PositiveInterface True), or the last one before a downstream interface (False). This is the
    ''' same plus-or-minus-one rule GetGasSectionListForPipe uses; an upstream interface at Station
    ''' 3 makes station 4 return True.
    ''' </summary>
    Public Function GasStationContainsInterface(ByVal PipeIndex As Integer, ByVal GasSectionIndex As Integer, ByVal PositiveInterface As Boolean) As Boolean
        Dim ContainsInterface As Boolean = False
        Dim GasSegmentList = RetrieveGasSegmentsForPipeIndex(PipeIndex)
        For Each GasSegment As GasBubble.GasSegment In GasSegmentList
            If PositiveInterface Then
                If Not GasSegment.UpstreamConnectedToJct Then
                    If GasSegment.GasInterface_Upstream.Station = GasSectionIndex - 1 Then
                        ContainsInterface = True
                        Exit For
                    End If
                End If
            Else
                If Not GasSegment.DownstreamConnectedToJct Then
                    If GasSegment.GasInterface_Downstream.Station = GasSectionIndex + 1 Then
                        ContainsInterface = True
                        Exit For
                    End If
                End If
            End If
        Next
        Return ContainsInterface
    End Function

    ''' <summary>
    ''' Gives a segment with ID 0 the next ID after the largest in the list, or 1 for an empty list;
    ''' IDs 1, 4 and 2 already present give 5. Non-zero IDs are kept as passed, with no check
    ''' against the list.
    ''' </summary>
    Private Sub AddGasSegmentToList(ByRef List_ExistingGasSegments As List(Of GasBubble.GasSegment), ByVal GasSegment_New As GasBubble.GasSegment)
        If GasSegment_New.GasSegmentID = 0 Then
            If List_ExistingGasSegments.Count > 0 Then
                GasSegment_New.GasSegmentID = List_ExistingGasSegments.OrderBy(Function(GasSegment) GasSegment.GasSegmentID).LastOrDefault.GasSegmentID + 1
            Else
                GasSegment_New.GasSegmentID = 1
            End If
        End If
        ' The list is changed in place; ByRef does not replace it here.
        List_ExistingGasSegments.Add(GasSegment_New)
    End Sub

    ''' <summary>
    ''' Adds the junction at each connected end, taking it from the pipe's own ends in PipeObj, then
    ''' removes repeats.
    ''' </summary>
    Private Sub AddDrainedJunctionsFromGasSegmentToList(ByRef List_ExistingDrainedJunctions As List(Of Integer), ByVal GasSegment_Selected As GasBubble.GasSegment)
        If GasSegment_Selected.UpstreamConnectedToJct Then
            List_ExistingDrainedJunctions.Add(PipeObj(GasSegment_Selected.PipeIndex).UpstreamJctIndex)
        End If
        If GasSegment_Selected.DownstreamConnectedToJct Then
            List_ExistingDrainedJunctions.Add(PipeObj(GasSegment_Selected.PipeIndex).DownstreamJctIndex)
        End If

        ' Distinct builds a new list and ByRef hands it back, so when the field is passed in, the
        ' field ends up pointing at the new list.
        List_ExistingDrainedJunctions = List_ExistingDrainedJunctions.Distinct.ToList
    End Sub

    ''' <summary>
    ''' Pushes the bubble's drained state onto each drained junction: the drained flag, the current
    ''' gas pressure, zone 1 for an air valve, and the drained open/close logic for a relief valve
    ''' at the current time. Callers run it only after Current_GasPressurePSIA holds the value to
    ''' publish.
    ''' </summary>
    Private Sub SetDrainedJunctionStatus()
        For Each JctIndex As Integer In List_WorkingDrainedJunctions
            JctObj(JctIndex).FillingDrainingIsJunctionDrained = True
            JctObj(JctIndex).FillingDrainingGasPressure = Current_GasPressurePSIA
            If JctObj(JctIndex).JctType = JunctionType.iAirValve Then
                JctObj(JctIndex).JAirValve.Zone = 1
            ElseIf JctObj(JctIndex).JctType = JunctionType.iReliefValve Then
                JctObj(JctIndex).JReliefValve.DrainedReliefValveOpenClose_FillingDraining(CurrentTime)
            End If
        Next
    End Sub

    ''' <summary>
    ''' If any listed pipe starts with a gas/liquid interface, every pipe is built from its own
    ''' state. Otherwise every pipe is treated as fully gas-filled.
    ''' </summary>
    Private Sub InitializeGasSegments(ByVal List_InitialPipeIndex As List(Of Integer))
        Dim PipeFillingStateList = (From PipeIndex As Integer In List_InitialPipeIndex Select PipeObj(PipeIndex).FillingDrainingInitialState).Distinct.ToList
        If PipeFillingStateList.Contains(pipefillingPhaseEnum.pipefillingPhaseInterfaceGasLiquid) _
            Or PipeFillingStateList.Contains(pipefillingPhaseEnum.pipefillingPhaseInterfaceLiquidGas) Then
            Call InitializeGasSegmentsByInterface(List_InitialPipeIndex)
        Else
            Call InitializeGasSegmentsByGasPipe(List_InitialPipeIndex)
        End If
    End Sub

    ''' <summary>
    ''' Builds one segment per pipe from its initial filling state and records the junctions at its
    ''' connected ends.
    ''' </summary>
    Private Sub InitializeGasSegmentsByInterface(ByVal List_InitialPipeIndex As List(Of Integer))
        For Each PipeIndex As Integer In List_InitialPipeIndex
            Dim GasSegment As GasSegment
            With PipeObj(PipeIndex)
                Select Case .FillingDrainingInitialState
                    Case pipefillingPhaseEnum.pipefillingPhaseGas
                        ' A shuttle valve pressure source at the upstream end keeps that end
                        ' unconnected, with its interface at 0 ft, so the source junction is not
                        ' recorded as drained; the downstream end is connected.
                        If JctObj(.UpstreamJctIndex).SpecialCondition = JunctionSpecialCondition.ShuttleValvePressureSource Then
                            GasSegment = New GasBubble.GasSegment(PipeIndex, False, .UpstreamJctIndex, True, .DownstreamJctIndex, 0, -1, 0, 0)
                        ElseIf JctObj(.DownstreamJctIndex).SpecialCondition = JunctionSpecialCondition.ShuttleValvePressureSource Then
                            ' Source at the downstream end: the downstream interface is placed at
                            ' the full pipe length, and only the upstream junction becomes
                            ' drained.
                            GasSegment = New GasBubble.GasSegment(PipeIndex, True, .UpstreamJctIndex, False, .DownstreamJctIndex, -1, .LengthTotalFeet, 0, 0)
                        Else
                            GasSegment = New GasBubble.GasSegment(PipeIndex, True, .UpstreamJctIndex, True, .DownstreamJctIndex, -1, -1, 0, 0)
                        End If

                    ' Liquid upstream, gas downstream: an upstream interface at the initial
                    ' interface location, with gas reaching the downstream junction.
                    Case pipefillingPhaseEnum.pipefillingPhaseInterfaceLiquidGas
                        GasSegment = New GasBubble.GasSegment(PipeIndex, False, .UpstreamJctIndex, True, .DownstreamJctIndex, .FillingDrainingInitialInterfaceLocation_LengthFT, -1, 0, 0)
                    ' Gas upstream, liquid downstream: gas reaches the upstream junction, and the
                    ' downstream interface sits at the initial location.
                    Case pipefillingPhaseEnum.pipefillingPhaseInterfaceGasLiquid
                        GasSegment = New GasBubble.GasSegment(PipeIndex, True, .UpstreamJctIndex, False, .DownstreamJctIndex, -1, .FillingDrainingInitialInterfaceLocation_LengthFT, 0, 0)
                End Select
                Call AddGasSegmentToList(List_WorkingGasSegments, GasSegment)
                Call AddDrainedJunctionsFromGasSegmentToList(List_WorkingDrainedJunctions, GasSegment)
            End With
        Next
    End Sub

    ''' <summary>
    ''' Same as the gas case of InitializeGasSegmentsByInterface, applied to every pipe regardless
    ''' of its recorded initial state.
    ''' </summary>
    Private Sub InitializeGasSegmentsByGasPipe(ByVal List_InitialPipeIndex As List(Of Integer))
        For Each PipeIndex As Integer In List_InitialPipeIndex
            Dim GasSegment As GasSegment
            With PipeObj(PipeIndex)
                If JctObj(.UpstreamJctIndex).SpecialCondition = JunctionSpecialCondition.ShuttleValvePressureSource Then
                    GasSegment = New GasBubble.GasSegment(PipeIndex, False, .UpstreamJctIndex, True, .DownstreamJctIndex, 0, -1, 0, 0)
                ElseIf JctObj(.DownstreamJctIndex).SpecialCondition = JunctionSpecialCondition.ShuttleValvePressureSource Then
                    GasSegment = New GasBubble.GasSegment(PipeIndex, True, .UpstreamJctIndex, False, .DownstreamJctIndex, -1, .LengthTotalFeet, 0, 0)
                Else
                    GasSegment = New GasBubble.GasSegment(PipeIndex, True, .UpstreamJctIndex, True, .DownstreamJctIndex, -1, -1, 0, 0)
                End If

                Call AddGasSegmentToList(List_WorkingGasSegments, GasSegment)
                Call AddDrainedJunctionsFromGasSegmentToList(List_WorkingDrainedJunctions, GasSegment)
            End With
        Next
    End Sub

    ''' <summary>
    ''' Takes the given segment objects as they are, so a split child shares them with the group the
    ''' parent recorded.
    ''' </summary>
    Private Sub InitializeGasSegments(ByVal List_ExistingGasSegments As List(Of GasSegment))
        For Each GasSegment As GasBubble.GasSegment In List_ExistingGasSegments
            Call AddGasSegmentToList(List_WorkingGasSegments, GasSegment)
            Call AddDrainedJunctionsFromGasSegmentToList(List_WorkingDrainedJunctions, GasSegment)
        Next
    End Sub

    ''' <summary>
    ''' Checkpoint segments are added directly, bypassing AddGasSegmentToList, so their saved IDs
    ''' are kept.
    ''' </summary>
    Private Sub InitializeGasSegments(ByVal List_GasSegmentCheckpoint As List(Of Checkpoint.CheckpointGasSegment), ByVal List_DrainedJunctionIndex As List(Of Integer))
        For Each GasSegment As Checkpoint.CheckpointGasSegment In List_GasSegmentCheckpoint
            List_WorkingGasSegments.Add(New GasBubble.GasSegment(GasSegment))
        Next
        Checkpoint.CopyList(List_DrainedJunctionIndex, List_WorkingDrainedJunctions)
    End Sub

    ''' <summary>
    ''' Spreads the air valve's gas volume equally over its pipes and places one interface per pipe
    ''' at that volume's length from the valve. For example, 0.6 ft3 over 3 pipes gives 0.2 ft3
    ''' each, which is 2 ft at an area of 0.1 ft2. A 100 ft pipe ending at the valve then gets its
    ''' upstream interface at 98 ft, and a pipe starting there gets its downstream interface at 2
    ''' ft.
    ''' </summary>
    Private Sub InitializeGasSegments(ByVal NewDrainedAirValveIndex As Integer)
        Dim ValveVolumeContribution = JctObj(NewDrainedAirValveIndex).JAirValve.GasVolume / JctObj(NewDrainedAirValveIndex).NumberOfPipes
        Dim GasSegmentPipeIndex As Integer
        Dim UpstreamInterfaceLoc As Double
        Dim DownstreamInterfaceLoc As Double
        Dim NewGasSegment As GasSegment
        ' Junction pipe lists are read here from 1 to NumberOfPipes.
        For i As Integer = 1 To JctObj(NewDrainedAirValveIndex).NumberOfPipes
            GasSegmentPipeIndex = JctObj(NewDrainedAirValveIndex).PipeIndex(i)
            ' Any pipe whose downstream junction is not the valve is treated as starting at it.
            If PipeObj(GasSegmentPipeIndex).DownstreamJctIndex = NewDrainedAirValveIndex Then
                UpstreamInterfaceLoc = PipeObj(GasSegmentPipeIndex).LengthTotalFeet - ValveVolumeContribution / PipeObj(GasSegmentPipeIndex).Area(diaChangeEnum.diaSolverReduced)
                NewGasSegment = New GasSegment(GasSegmentPipeIndex, False, PipeObj(GasSegmentPipeIndex).UpstreamJctIndex, True, NewDrainedAirValveIndex, UpstreamInterfaceLoc, -1, 0, 0)
            Else
                DownstreamInterfaceLoc = ValveVolumeContribution / PipeObj(GasSegmentPipeIndex).Area(diaChangeEnum.diaSolverReduced)
                NewGasSegment = New GasSegment(GasSegmentPipeIndex, True, NewDrainedAirValveIndex, False, PipeObj(GasSegmentPipeIndex).DownstreamJctIndex, -1, DownstreamInterfaceLoc, 0, 0)
            End If
            Call AddGasSegmentToList(List_WorkingGasSegments, NewGasSegment)
        Next
        ' Only the valve itself is recorded as drained.
        List_WorkingDrainedJunctions.Add(NewDrainedAirValveIndex)
    End Sub

    ''' <summary>
    ''' Converts the chosen pressure to psia and the chosen temperature to degrees Rankine. Each
    ''' comes either from the system ambient or liquid value, or from the pipe's user-specified
    ''' value.
    ''' </summary>
    Private Sub InitializeGasConditions(ByVal InitialPipeIndex As Integer)
        With PipeObj(InitialPipeIndex)
            If .FillingDrainingGasUsesAmbientPressure Then
                Initial_GasPressurePSIA = ConvertPressure(SystemData.AmbientPressure, SystemData.AmbientPressureUnits, "psia")
            Else
                Initial_GasPressurePSIA = ConvertPressure(.FillingDrainingGasInitialUserSpecifiedPressure, .FillingDrainingGasInitialUserSpecifiedPressureUnits, "psia")
            End If
            If .FillingDrainingGasUsesLiquidTemperature Then
                Initial_GasTemperatureDEGR = ConvertTemperature(SystemData.Temperature, SystemData.TemperatureUnits, "deg. R")
            Else
                Initial_GasTemperatureDEGR = ConvertTemperature(.FillingDrainingGasInitialUserSpecifiedTemperature, .FillingDrainingGasInitialUserSpecifiedTemperatureUnits, "deg. R")
            End If
        End With
    End Sub

    ''' <summary>
    ''' The child starts from the parent's Current pressure rather than its initial one, while its
    ''' temperature is the parent's fixed bubble temperature.
    ''' </summary>
    Private Sub InitializeGasBubbleConditions(ByVal GasBubble_Parent As GasBubble)
        With GasBubble_Parent
            Gas_MolecularWeight = .Gas_MolecularWeight
            Gas_IsentropicExpansionFactor = .Gas_IsentropicExpansionFactor
            Gas_CompressionExpansionPolytropicIndex = .Gas_CompressionExpansionPolytropicIndex
            Initial_GasPressurePSIA = .Current_GasPressurePSIA
            Initial_GasTemperatureDEGR = .Initial_GasTemperatureDEGR
            Gas_SpecificGasConstant = .Gas_SpecificGasConstant
            Gas_CriticalPressureRatio = .Gas_CriticalPressureRatio
            ' Ideal-gas density from the inherited pressure and temperature, the same relation
            ' CalculateInitialThermophysicalInformation uses.
            Initial_GasDensityLBM_FT3 = Initial_GasPressurePSIA / (Gas_SpecificGasConstant * Initial_GasTemperatureDEGR)
        End With
    End Sub

    ''' <summary>
    ''' Derives the gas constant, critical pressure ratio and initial density. The gas properties,
    ''' initial pressure and initial temperature must already be set.
    ''' </summary>
    Private Sub CalculateInitialThermophysicalInformation()
        ' The gas constant is inversely proportional to the molecular weight, so doubling the
        ' weight halves it.
        Gas_SpecificGasConstant = 1.9858532979618 / Gas_MolecularWeight / 0.00128506746
        ' Critical ratio (2/(k+1))^(k/(k-1)) for isentropic factor k. With k = 1.4 the base is
        ' 0.8333 and the exponent 3.5, giving about 0.528.
        Gas_CriticalPressureRatio = (2 / (Gas_IsentropicExpansionFactor + 1)) ^ (Gas_IsentropicExpansionFactor / (Gas_IsentropicExpansionFactor - 1))
        ' Ideal-gas density: pressure divided by the gas constant times temperature.
        Initial_GasDensityLBM_FT3 = Initial_GasPressurePSIA / (Gas_SpecificGasConstant * Initial_GasTemperatureDEGR)
    End Sub
    ''' <summary>
    ''' Saves Next pressure and density, so a restored bubble resumes from the last solved pressure.
    ''' It also saves the constants, temperature, drained junctions, current segments, and any split
    ''' groups still waiting for SplitGasBubble.
    ''' </summary>
    Public Function BuildCheckpoint() As Checkpoint.CheckpointGasBubble
        Dim ReturnCheckpoint As New Checkpoint.CheckpointGasBubble
        With ReturnCheckpoint
            .mvarBubbleID = Bubble_ID
            .mvarGasMolecularWeight = Gas_MolecularWeight
            .mvarGasIsentropicExpansionFactor = Gas_IsentropicExpansionFactor
            .mvarGasCompressionExpansionPolytropicIndex = Gas_CompressionExpansionPolytropicIndex
            .mvarGasSpecificGasConstant = Gas_SpecificGasConstant
            .mvarGasCriticalPressureRatio = Gas_CriticalPressureRatio
            .mvarGasPressurePSIA = Next_GasPressurePSIA
            .mvarGasDensityLBM_FT3 = Next_GasDensityLBM_FT3
            .mvarGasTemperatureDEGR = Initial_GasTemperatureDEGR

            ' Drained junctions go into the checkpoint list through Checkpoint.CopyList.
            Checkpoint.CopyList(List_WorkingDrainedJunctions, .mvarDrainedJunctionsList)
            .mvarGasSegmentList = New List(Of Checkpoint.CheckpointGasSegment)
            For Each GasSegment As GasBubble.GasSegment In List_WorkingGasSegments
                .mvarGasSegmentList.Add(GasSegment.BuildCheckpoint())
            Next

            .mvarSplitBubbleGasSegmentLists = New List(Of List(Of Checkpoint.CheckpointGasSegment))
            For Each GasSegmentList In List_SplitGasSegments
                Dim CheckpointGasSegmentList As New List(Of Checkpoint.CheckpointGasSegment)
                For Each GasSegment As GasBubble.GasSegment In GasSegmentList
                    CheckpointGasSegmentList.Add(GasSegment.BuildCheckpoint)
                Next
                .mvarSplitBubbleGasSegmentLists.Add(CheckpointGasSegmentList)
            Next
        End With
        Return ReturnCheckpoint
    End Function
#End Region

#Region "Transient Functions"
    ''' <summary>
    ''' Sets Current and Next equal at the start, with volume summed from the newly built segments,
    ''' so the first residual evaluation works from the starting pressure, density and volume.
    ''' </summary>
    Private Sub TransferInitialGasConditionsToCurrent()
        Current_GasPressurePSIA = Initial_GasPressurePSIA
        Current_GasDensityLBM_FT3 = Initial_GasDensityLBM_FT3
        Current_GasVolumeFT3 = CalculateGasBubbleVolume()
        Next_GasPressurePSIA = Initial_GasPressurePSIA
        Next_GasDensityLBM_FT3 = Initial_GasDensityLBM_FT3
        Next_GasVolumeFT3 = Current_GasVolumeFT3
    End Sub

    ''' <summary>
    ''' Commits a step. Station reseeding must come first, because it indexes the old working list
    ''' in parallel with the moved copies. The split test must compare drained lists before the
    ''' working list is swapped.
    ''' </summary>
    Private Sub TransferNextGasConditionsToCurrent(ByVal List_MovedGasSegments As List(Of GasBubble.GasSegment),
                                                   ByVal List_UpdatedGasSegments As List(Of GasBubble.GasSegment),
                                                   ByVal List_UpdatedDrainedJunctionIndex As List(Of Integer))
        Call UpdatePipeStationsFromNewGasSegments(List_MovedGasSegments, List_UpdatedDrainedJunctionIndex)

        Dim GasBubbleSplitState As Boolean
        ' When no junction was crossed, CrossedJunctionUpdate hands back the working list itself,
        ' so the lists match and no split check runs. Otherwise the updated list is sorted, so
        ' even a reordering counts as a change. The check then runs but records something only
        ' when it finds more than one group.
        If Not List_WorkingDrainedJunctions.SequenceEqual(List_UpdatedDrainedJunctionIndex) Then
            GasBubbleSplitState = True
        Else
            GasBubbleSplitState = False
        End If

        ' From here on the bubble works on the new segment list and the new drained set.
        List_WorkingGasSegments = List_UpdatedGasSegments
        List_WorkingDrainedJunctions = List_UpdatedDrainedJunctionIndex

        Current_GasPressurePSIA = Next_GasPressurePSIA
        Current_GasDensityLBM_FT3 = Next_GasDensityLBM_FT3
        ' Volume is recomputed from the moved interface positions rather than taken from
        ' Next_GasVolumeFT3.
        Current_GasVolumeFT3 = CalculateGasBubbleVolume()
        ' Republishes the new current pressure to every drained junction, replacing the interim
        ' value UpdateDrainedJunctionList stored.
        Call SetDrainedJunctionStatus()

        ' A bubble with no segments left skips the split check, whose first step reads the list's
        ' first entry.
        If GasBubbleSplitState AndAlso List_WorkingGasSegments.Count > 0 Then
            Call GasBubbleSplitCheck(List_WorkingGasSegments)
        End If
    End Sub

    ''' <summary>
    ''' Where an interface has moved to a different station inside the pipe, the station next to it
    ''' is seeded. Where it crossed a junction, as in GetCrossedJunctionIndices, the segment is
    ''' grouped under the junction it crossed.
    ''' </summary>
    Private Sub UpdatePipeStationsFromNewGasSegments(ByVal List_MovedGasSegments As List(Of GasBubble.GasSegment), ByVal List_UpdatedDrainedJunctionIndex As List(Of Integer))
        ' Maps a junction index to the moved segments whose interface ran past that junction.
        Dim Dictionary_CrossedJunction As New Dictionary(Of Integer, List(Of GasBubble.GasSegment))
        Dim CrossedJunctionIndex As Integer
        ' Entry i of the moved list is the moved copy of entry i of the working list;
        ' UpdateTransientStep builds them in the same order.
        For i As Integer = 0 To List_MovedGasSegments.Count - 1
            For j As Integer = 1 To 2
                Dim NewGasInterface As GasBubble.GasInterface
                Dim OldGasInterface As GasBubble.GasInterface
                Dim IsGasInterfaceConnectedToJunction As Boolean
                If j = 1 Then
                    NewGasInterface = List_MovedGasSegments(i).GasInterface_Upstream
                    OldGasInterface = List_WorkingGasSegments(i).GasInterface_Upstream
                    ' Connection state is read from the old segment, so an end that
                    ' CrossedJunctionUpdate has just connected is still handled here as an
                    ' interface.
                    IsGasInterfaceConnectedToJunction = List_WorkingGasSegments(i).UpstreamConnectedToJct
                Else
                    NewGasInterface = List_MovedGasSegments(i).GasInterface_Downstream
                    OldGasInterface = List_WorkingGasSegments(i).GasInterface_Downstream
                    IsGasInterfaceConnectedToJunction = List_WorkingGasSegments(i).DownstreamConnectedToJct
                End If
                If Not IsGasInterfaceConnectedToJunction Then
                    ' Nothing is done when the interface stayed in its station.
                    If Not NewGasInterface.Station = OldGasInterface.Station Then
                        ' Uses the same crossing rules as GetCrossedJunctionIndices for each
                        ' interface.
                        If (j = 1 AndAlso NewGasInterface.Station < PipeObj(OldGasInterface.PipeIndex).NSections AndAlso NewGasInterface.Station >= 0) _
                            OrElse (j = 2 AndAlso NewGasInterface.Station <= PipeObj(OldGasInterface.PipeIndex).NSections AndAlso NewGasInterface.Station > 0) Then
                            ' Interior move: InitializeNewPipeStation gives the gas-side neighbour
                            ' of the new interface station that station's flows.
                            Call InitializeNewPipeStation(OldGasInterface, NewGasInterface.Station)
                        Else
                            ' With 10 sections, an upstream interface at Station 10 or a
                            ' downstream one at Station 11 is filed under the downstream junction.
                            ' A downstream interface at Station 0 or an upstream one at -1 is
                            ' filed under the upstream junction.
                            If NewGasInterface.Station <= 0 Then
                                CrossedJunctionIndex = List_MovedGasSegments(i).UpstreamJctIndex
                            Else
                                CrossedJunctionIndex = List_MovedGasSegments(i).DownstreamJctIndex
                            End If
                            If Not Dictionary_CrossedJunction.ContainsKey(CrossedJunctionIndex) Then
                                Dictionary_CrossedJunction(CrossedJunctionIndex) = New List(Of GasBubble.GasSegment)
                            End If
                            ' A segment whose two interfaces both cross the same junction is
                            ' listed under it twice.
                            Dictionary_CrossedJunction(CrossedJunctionIndex).Add(List_MovedGasSegments(i))
                        End If
                    End If
                End If
            Next
        Next
        ' All crossed junctions are handled together, once every interface has been checked.
        Call UpdatePipeStationsThroughConnectingJunctions(Dictionary_CrossedJunction, List_UpdatedDrainedJunctionIndex)
    End Sub

    ''' <summary>
    ''' Rewrites the flows at the two end stations of each pipe meeting a crossed junction. If the
    ''' junction is drained after this step, crossing pipes get zero flow at the junction end, and
    ''' other pipes copy the neighbouring flow to the end. If the junction is liquid-filled,
    ''' crossing pipes copy the neighbouring flow, and its total magnitude is then shared among the
    ''' other pipes by area.
    ''' </summary>
    Private Sub UpdatePipeStationsThroughConnectingJunctions(ByVal Dictionary_CrossedJunctionIndex As Dictionary(Of Integer, List(Of GasSegment)),
                                                             ByVal List_UpdatedDrainedJunctionIndex As List(Of Integer))
        If Dictionary_CrossedJunctionIndex.Count > 0 Then
            For Each entry In Dictionary_CrossedJunctionIndex
                Dim JctIndex = entry.Key
                Dim List_CrossedGasSegments = entry.Value
                ' Crossing is tracked per pipe: any crossed segment in a pipe marks the whole pipe
                ' as crossing.
                Dim List_CrossedGasSegmentPipeIndices = (From TempGasSegment In List_CrossedGasSegments Select TempPipeIndex = TempGasSegment.PipeIndex).ToList
                Dim PipeIndex As Integer
                Dim NewFlowRate As Double
                Dim FirstStation As Integer
                Dim LastStation As Integer
                Dim TotalCrossingFlow As Double = 0
                Dim NonCrossingArea As Double = 0
                For n As Integer = 1 To JctObj(JctIndex).NumberOfPipes
                    PipeIndex = JctObj(JctIndex).PipeIndex(n)
                    ' The code treats a positive signed index as the pipe ending at this junction,
                    ' so the end station is NSections and its neighbour NSections - 1; otherwise
                    ' they are stations 0 and 1.
                    If JctObj(JctIndex).PipeIndexSigned(n) > 0 Then
                        FirstStation = PipeObj(PipeIndex).NSections
                        LastStation = PipeObj(PipeIndex).NSections - 1
                    Else
                        FirstStation = 0
                        LastStation = 1
                    End If
                    ' The updated drained list, not the junction's current flag, decides the
                    ' branch.
                    If List_UpdatedDrainedJunctionIndex.Contains(JctIndex) Then
                        If List_CrossedGasSegmentPipeIndices.Contains(PipeIndex) Then
                            NewFlowRate = 0
                        Else
                            ' For a non-crossing pipe at a drained junction, the neighbour's
                            ' downstream-side flow is copied to both sides of both stations.
                            NewFlowRate = PipeObj(PipeIndex).FlowDnSecNew(LastStation)
                        End If
                        PipeObj(PipeIndex).FlowDnSecNew(FirstStation) = NewFlowRate
                        PipeObj(PipeIndex).FlowUpSecNew(FirstStation) = NewFlowRate
                        PipeObj(PipeIndex).FlowDnSecNew(LastStation) = NewFlowRate
                        PipeObj(PipeIndex).FlowUpSecNew(LastStation) = NewFlowRate
                    Else
                        ' Junction filled after this step: crossing pipes take the neighbouring
                        ' flow at their end, and its magnitude is added to the total shared out
                        ' below.
                        If List_CrossedGasSegmentPipeIndices.Contains(PipeIndex) Then
                            NewFlowRate = PipeObj(PipeIndex).FlowDnSecNew(LastStation)
                            TotalCrossingFlow += Math.Abs(NewFlowRate)
                            PipeObj(PipeIndex).FlowDnSecNew(FirstStation) = NewFlowRate
                            PipeObj(PipeIndex).FlowUpSecNew(FirstStation) = NewFlowRate
                        Else
                            NonCrossingArea += PipeObj(PipeIndex).Area(diaChangeEnum.diaSolverReduced)
                        End If
                    End If
                Next
                ' Only filled junctions redistribute; at a drained junction every pipe was already
                ' set in the first loop.
                If Not List_UpdatedDrainedJunctionIndex.Contains(JctIndex) Then
                    For k As Integer = 1 To JctObj(JctIndex).NumberOfPipes
                        PipeIndex = JctObj(JctIndex).PipeIndex(k)
                        If Not List_CrossedGasSegmentPipeIndices.Contains(PipeIndex) Then
                            If JctObj(JctIndex).PipeIndexSigned(k) > 0 Then
                                FirstStation = PipeObj(PipeIndex).NSections
                                LastStation = PipeObj(PipeIndex).NSections - 1
                                ' Area-weighted share of the total. For example, a total of 2 with
                                ' areas 0.1 and 0.3 gives 0.5 and 1.5. The sign is negative for
                                ' pipes whose downstream end is this junction. This loop only
                                ' reaches non-crossing pipes, so NonCrossingArea is non-zero whenever
                                ' it divides.
                                NewFlowRate = -TotalCrossingFlow * PipeObj(PipeIndex).Area(diaChangeEnum.diaSolverReduced) / NonCrossingArea
                            Else
                                FirstStation = 0
                                LastStation = 1
                                ' Pipes starting at the junction get the positive share.
                                NewFlowRate = TotalCrossingFlow * PipeObj(PipeIndex).Area(diaChangeEnum.diaSolverReduced) / NonCrossingArea
                            End If

                            PipeObj(PipeIndex).FlowDnSecNew(FirstStation) = NewFlowRate
                            PipeObj(PipeIndex).FlowUpSecNew(FirstStation) = NewFlowRate
                            PipeObj(PipeIndex).FlowDnSecNew(LastStation) = NewFlowRate
                            PipeObj(PipeIndex).FlowUpSecNew(LastStation) = NewFlowRate
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sums length times reduced-diameter area over all segments, taking connected ends as 0 or the
    ''' full pipe length. A 100 ft pipe of area 0.2 ft2, with its upstream interface at 37 ft and a
    ''' connected downstream end, adds 63 × 0.2 = 12.6 ft3.
    ''' </summary>
    Private Function CalculateGasBubbleVolume() As Single
        Dim GasBubbleVolume As Double = 0
        For Each GasSegment As GasBubble.GasSegment In List_WorkingGasSegments
            Dim UpstreamLocation As Double
            Dim DownstreamLocation As Double
            UpstreamLocation = If(GasSegment.UpstreamConnectedToJct, 0, GasSegment.GasInterface_Upstream.LocationFeet)
            DownstreamLocation = If(GasSegment.DownstreamConnectedToJct, PipeObj(GasSegment.PipeIndex).LengthTotalFeet, GasSegment.GasInterface_Downstream.LocationFeet)
            GasBubbleVolume += (DownstreamLocation - UpstreamLocation) * PipeObj(GasSegment.PipeIndex).Area(diaChangeEnum.diaSolverReduced)
        Next
        ' Accumulated in Double and returned as Single.
        Return GasBubbleVolume
    End Function

    ''' <summary>
    ''' Advances every segment by one time step using the interface velocities stored during the
    ''' last SolveNextGasMovement, so that solve must come first in the step. The work is done on
    ''' copies; committed state changes only in TransferNextGasConditionsToCurrent.
    ''' </summary>
    Friend Sub UpdateTransientStep()
        Dim List_MovedGasSegments As New List(Of GasBubble.GasSegment)
        Dim List_UpdatedDrainedJunctionIndex As New List(Of Integer)
        ' Maps a junction index to the IDs of moved segments that reached it.
        Dim Dictionary_CrossedJunction As New Dictionary(Of Integer, List(Of Integer))
        Dim UpdatedGasSegmentInfo As (List_UpdatedGasSegments As List(Of GasBubble.GasSegment), List_UpdatedDrainedJunctionIndex As List(Of Integer))

        For Each GasSegment As GasBubble.GasSegment In List_WorkingGasSegments
            ' The copy gets its own interfaces, so the original keeps its old stations for the
            ' comparison in UpdatePipeStationsFromNewGasSegments.
            Dim NewGasSegment As New GasBubble.GasSegment(GasSegment)
            ' Connected ends have no interface to move.
            If Not GasSegment.UpstreamConnectedToJct Then
                NewGasSegment.UpdateInterfaceLocation(GasSegment.GasInterface_Upstream)
            End If
            If Not GasSegment.DownstreamConnectedToJct Then
                NewGasSegment.UpdateInterfaceLocation(GasSegment.GasInterface_Downstream)
            End If
            List_MovedGasSegments.Add(NewGasSegment)
        Next

        ' A segment reaching two junctions is listed under both, and one reaching the same
        ' junction from both ends is listed there twice.
        For Each GasSegment As GasBubble.GasSegment In List_MovedGasSegments
            Dim CrossedJunctions = GasSegment.GetCrossedJunctionIndices()
            If CrossedJunctions.Item1 > -1 Then
                If Not Dictionary_CrossedJunction.ContainsKey(CrossedJunctions.Item1) Then
                    Dictionary_CrossedJunction(CrossedJunctions.Item1) = New List(Of Integer)
                End If
                Dictionary_CrossedJunction(CrossedJunctions.Item1).Add(GasSegment.GasSegmentID)
            End If
            If CrossedJunctions.Item2 > -1 Then
                If Not Dictionary_CrossedJunction.ContainsKey(CrossedJunctions.Item2) Then
                    Dictionary_CrossedJunction(CrossedJunctions.Item2) = New List(Of Integer)
                End If
                Dictionary_CrossedJunction(CrossedJunctions.Item2).Add(GasSegment.GasSegmentID)
            End If
        Next
        ' May throw FillDrainTwoPhaseException. In that case the working segments, drained list
        ' and junction flags are left as they were, because the commit and
        ' UpdateDrainedJunctionList are not reached.
        UpdatedGasSegmentInfo = CrossedJunctionUpdate(Dictionary_CrossedJunction, List_MovedGasSegments)

        Call TransferNextGasConditionsToCurrent(List_MovedGasSegments, UpdatedGasSegmentInfo.List_UpdatedGasSegments, UpdatedGasSegmentInfo.List_UpdatedDrainedJunctionIndex)
    End Sub

    ''' <summary>
    ''' Regroups segments by junction connectivity. Each pass flood-fills from the first remaining
    ''' segment and removes what it found, repeating until the remaining segments form a single
    ''' group. For example, segments A and B sharing junction 5, plus segment C alone, give the
    ''' groups [A, B] and [C].
    ''' </summary>
    Private Sub GasBubbleSplitCheck(ByVal List_UpdatedGasSegments As List(Of GasBubble.GasSegment))

        ' A separate list, so the removals below do not touch the bubble's working list.
        Dim List_TemporaryGasSegments As List(Of GasBubble.GasSegment) = (From UpdatedGasSegment In List_UpdatedGasSegments Select UpdatedGasSegment).ToList
        Dim GasSegment_Reference As GasBubble.GasSegment = List_TemporaryGasSegments(0)
        Dim List_ConnectedGasSegments As List(Of GasBubble.GasSegment) = GetConnectedGasSegments(List_TemporaryGasSegments, GasSegment_Reference) 'Prime the loop with initial gas segment
        Dim List_SplitGasSegments As New List(Of List(Of GasBubble.GasSegment))

        List_SplitGasSegments.Add(List_ConnectedGasSegments)
        ' Compares by sorted segment ID, so IDs need to be unique within the list for this
        ' comparison to match.
        While Not List_TemporaryGasSegments.OrderBy(Function(x) x.GasSegmentID).SequenceEqual(List_ConnectedGasSegments.OrderBy(Function(y) y.GasSegmentID))
            List_TemporaryGasSegments.RemoveAll(Function(GasSegmentToCheck As GasSegment) As Boolean
                                                    Return List_ConnectedGasSegments.Exists(Function(CompareGasSegment As GasSegment) CompareGasSegment.GasSegmentID = GasSegmentToCheck.GasSegmentID)
                                                End Function)
            If List_TemporaryGasSegments.Count > 0 Then
                GasSegment_Reference = List_TemporaryGasSegments(0)
                List_ConnectedGasSegments = GetConnectedGasSegments(List_TemporaryGasSegments, GasSegment_Reference)
            End If
            ' Each pass appends the group just found; the first group was added before the loop.
            List_SplitGasSegments.Add(List_ConnectedGasSegments)
        End While
        If List_SplitGasSegments.Count > 1 Then '>1 bubble
            ' A single group means the bubble is still whole, and nothing is recorded.
            Me.List_SplitGasSegments.AddRange(List_SplitGasSegments)
        End If
    End Sub

    ''' <summary>
    ''' Breadth-first walk from GasSegment_Initial. Two segments are linked when both have an end
    ''' connected to the same junction; interface ends link nothing, so a segment with two interface
    ''' ends forms its own group.
    ''' </summary>
    Private Function GetConnectedGasSegments(ByVal List_GasSegments As List(Of GasSegment), ByVal GasSegment_Initial As GasSegment) As List(Of GasSegment)
        Dim List_ConnectingGasSegments As New List(Of GasSegment)
        Dim List_JunctionCheck As New List(Of GasSegment)
        List_JunctionCheck.Add(GasSegment_Initial)
        While List_JunctionCheck.Count > 0
            Dim CurrentGasSegment As GasSegment
            CurrentGasSegment = List_JunctionCheck(0)
            If CurrentGasSegment.DownstreamConnectedToJct Then
                ' The current segment matches its own test and is added again; the duplicate and
                ' visited removal below drops it.
                List_JunctionCheck.AddRange(List_GasSegments.Where(Function(GasSegment) GasSegment.UpstreamJctIndex = CurrentGasSegment.DownstreamJctIndex And GasSegment.UpstreamConnectedToJct))
                List_JunctionCheck.AddRange(List_GasSegments.Where(Function(GasSegment) GasSegment.DownstreamJctIndex = CurrentGasSegment.DownstreamJctIndex And GasSegment.DownstreamConnectedToJct))
            End If
            If CurrentGasSegment.UpstreamConnectedToJct Then
                List_JunctionCheck.AddRange(List_GasSegments.Where(Function(GasSegment) GasSegment.UpstreamJctIndex = CurrentGasSegment.UpstreamJctIndex And GasSegment.UpstreamConnectedToJct))
                List_JunctionCheck.AddRange(List_GasSegments.Where(Function(GasSegment) GasSegment.DownstreamJctIndex = CurrentGasSegment.UpstreamJctIndex And GasSegment.DownstreamConnectedToJct))
            End If
            'Move current gas segment to list of connecting
            List_ConnectingGasSegments.Add(CurrentGasSegment)

            ' Keeps one entry per ID, then drops segments already collected, so each segment is
            ' visited once and the loop ends.
            List_JunctionCheck = List_JunctionCheck.GroupBy(Function(GasSegment) GasSegment.GasSegmentID).Select(Function(x) x.First).ToList
            List_JunctionCheck.RemoveAll(Function(GasSegmentToCheck As GasSegment) As Boolean
                                             Return List_ConnectingGasSegments.Exists(Function(CompareGasSegment As GasSegment) CompareGasSegment.GasSegmentID = GasSegmentToCheck.GasSegmentID)
                                         End Function)
        End While
        Return List_ConnectingGasSegments
    End Function

    ''' <summary>
    ''' Turns each recorded group into a new bubble, with consecutive IDs starting at
    ''' NextGasBubbleID, and advances that value for the caller. With NextGasBubbleID 7 and two
    ''' groups, the bubbles are 7 and 8 and the caller's value becomes 9. Returns an empty list when
    ''' no split is pending; this bubble's own segments are not removed here.
    ''' </summary>
    Public Function SplitGasBubble(ByRef NextGasBubbleID As Integer) As List(Of GasBubble)
        Dim List_GasBubbles As New List(Of GasBubble)
        If List_SplitGasSegments.Count > 0 Then
            For Each GasSegmentList In List_SplitGasSegments
                List_GasBubbles.Add(New GasBubble(NextGasBubbleID, GasSegmentList, Me))
                NextGasBubbleID += 1
            Next
        End If
        ' Cleared so the same groups are not turned into bubbles twice.
        List_SplitGasSegments.Clear()
        Return List_GasBubbles
    End Function

    ''' <summary>
    ''' Copies flows from the interface's new station to its neighbour on the gas side: the next
    ''' station for an upstream interface, the previous one for a downstream interface.
    ''' UpdatePipeStationsFromNewGasSegments calls it only for stations whose neighbour stays within
    ''' 0 to NSections.
    ''' </summary>
    Private Sub InitializeNewPipeStation(ByVal GasInterface_Old As GasBubble.GasInterface, ByVal NewGasInterfaceStation As Integer)
        Dim PipeIndex As Integer
        PipeIndex = GasInterface_Old.PipeIndex
        If GasInterface_Old.LiquidUpstream Then
            ' An upstream interface moving to Station 4 gives Station 5 the flows of Station 4.
            PipeObj(PipeIndex).FlowDnSecNew(NewGasInterfaceStation + 1) = PipeObj(PipeIndex).FlowDnSecNew(NewGasInterfaceStation)
            PipeObj(PipeIndex).FlowUpSecNew(NewGasInterfaceStation + 1) = PipeObj(PipeIndex).FlowUpSecNew(NewGasInterfaceStation)
        Else
            PipeObj(PipeIndex).FlowDnSecNew(NewGasInterfaceStation - 1) = PipeObj(PipeIndex).FlowDnSecNew(NewGasInterfaceStation)
            PipeObj(PipeIndex).FlowUpSecNew(NewGasInterfaceStation - 1) = PipeObj(PipeIndex).FlowUpSecNew(NewGasInterfaceStation)
        End If
    End Sub

    ''' <summary>
    ''' Resolves each junction an interface reached. At a drained junction reached by liquid, the
    ''' arriving segments close and the liquid continues into the other pipes, turning their
    ''' connected gas ends into interfaces. At a liquid junction reached by gas, the arriving ends
    ''' connect and new gas segments start in the other pipes. Returns the new segment list and the
    ''' drained junction list.
    ''' </summary>
    Private Function CrossedJunctionUpdate(ByVal Dictionary_CrossedJunction As Dictionary(Of Integer, List(Of Integer)),
                                              ByVal List_MovedGasSegments As List(Of GasBubble.GasSegment)) As (List_UpdatedGasSegments As List(Of GasBubble.GasSegment), List_UpdatedDrainedJunctionIndex As List(Of Integer))
        Dim List_UpdatedGasSegments As List(Of GasBubble.GasSegment)
        Dim List_CrossedJunctionIndex As List(Of Integer)
        Dim Dictionary_UpdatedJunctionDrainingState As Dictionary(Of Integer, Boolean)
        Dim List_NewGasSegments As List(Of GasBubble.GasSegment)
        Dim List_ClosedGasSegments As List(Of Integer)

        If Dictionary_CrossedJunction.Keys.Count <= 0 Then
            ' Nothing was crossed, so the moved list and the working drained list object itself
            ' are returned, which TransferNextGasConditionsToCurrent reads as no change.
            Return (List_MovedGasSegments, List_WorkingDrainedJunctions)
        End If
        ' A new list holding the same segment objects, so flag and interface changes made through
        ' it also show in List_MovedGasSegments.
        List_UpdatedGasSegments = (From MovedGasSegment In List_MovedGasSegments Select MovedGasSegment).ToList
        List_CrossedJunctionIndex = Dictionary_CrossedJunction.Keys.ToList
        Dictionary_UpdatedJunctionDrainingState = New Dictionary(Of Integer, Boolean)
        List_NewGasSegments = New List(Of GasSegment)
        List_ClosedGasSegments = New List(Of Integer)

        For Each CrossedJctIndex In List_CrossedJunctionIndex
            Dim List_GasSegmentIDs = Dictionary_CrossedJunction(CrossedJctIndex)
            ' Pipes of the segments that reached this junction; they are skipped when new
            ' interfaces are placed.
            Dim List_IncomingPipeIndices = (From TempGasSegment As GasBubble.GasSegment In List_MovedGasSegments Where List_GasSegmentIDs.Contains(TempGasSegment.GasSegmentID) Select TempGasSegment.PipeIndex).ToList
            Dim List_FillDrainTwoPhasePipes As New List(Of Integer) 'To output flagging pipes in case exception is thrown
            Dim TotalInflowMass As Single = 0
            ' Checked before this junction's segments are changed. The exception carries the
            ' incoming pipes as gas pipes and the flagged pipes as liquid pipes.
            If CheckJunction_FillDrainTwoPhaseCondition(CrossedJctIndex, List_IncomingPipeIndices, List_FillDrainTwoPhasePipes) Then
                Dim FillDrainTPErrorMessage As String
                FillDrainTPErrorMessage = GetFillingDrainingTwoPhaseError(CrossedJctIndex, List_IncomingPipeIndices, List_FillDrainTwoPhasePipes)
                Throw New FillDrainTwoPhaseException(FillDrainTPErrorMessage, CrossedJctIndex, List_IncomingPipeIndices, List_FillDrainTwoPhasePipes)
            End If

            With JctObj(CrossedJctIndex)
                For Each GasSegmentID In Dictionary_CrossedJunction(CrossedJctIndex)
                    Dim GasSegment = (From TempGasSegment As GasBubble.GasSegment In List_MovedGasSegments Where TempGasSegment.GasSegmentID = GasSegmentID).First
                    Dim OvershootFeet As Double = 0
                    Dim PipeIndex = GasSegment.PipeIndex
                    ' The junction was drained, so the arrival is liquid: the segment is closed,
                    ' and the overshoot is how far its interface went past the junction end.
                    If .FillingDrainingIsJunctionDrained Then
                        List_ClosedGasSegments.Add(GasSegment.GasSegmentID)
                        ' With a 100 ft pipe and the upstream interface at 100.4 ft, the overshoot
                        ' is 0.4 ft.
                        If GasSegment.DownstreamJctIndex = CrossedJctIndex AndAlso GasSegment.GasInterface_Upstream.LocationFeet > PipeObj(PipeIndex).LengthTotalFeet Then
                            OvershootFeet = GasSegment.GasInterface_Upstream.LocationFeet - PipeObj(PipeIndex).LengthTotalFeet
                        ElseIf GasSegment.UpstreamJctIndex = CrossedJctIndex AndAlso GasSegment.GasInterface_Downstream.LocationFeet < 0 Then
                            OvershootFeet = -GasSegment.GasInterface_Downstream.LocationFeet
                        End If
                    Else
                        ' The junction held liquid, so the arrival is gas: the reaching end
                        ' becomes connected, and the overshoot is how far the gas end went past
                        ' the pipe end.
                        If GasSegment.DownstreamJctIndex = CrossedJctIndex AndAlso GasSegment.GasInterface_Downstream.LocationFeet > PipeObj(PipeIndex).LengthTotalFeet Then
                            OvershootFeet = GasSegment.GasInterface_Downstream.LocationFeet - PipeObj(PipeIndex).LengthTotalFeet
                            List_UpdatedGasSegments(List_MovedGasSegments.IndexOf(GasSegment)).DownstreamConnectedToJct = True
                        ElseIf GasSegment.UpstreamJctIndex = CrossedJctIndex AndAlso GasSegment.GasInterface_Upstream.LocationFeet < 0 Then
                            OvershootFeet = -GasSegment.GasInterface_Upstream.LocationFeet
                            List_UpdatedGasSegments(List_MovedGasSegments.IndexOf(GasSegment)).UpstreamConnectedToJct = True
                        End If
                    End If
                    ' Mass of a column of the overshoot length at the pipe's density and reduced
                    ' area; a segment that matched neither condition adds nothing.
                    TotalInflowMass += OvershootFeet * PipeObj(PipeIndex).rho * PipeObj(PipeIndex).Area(diaChangeEnum.diaSolverReduced)
                Next
                ' Crossing toggles the junction between drained and filled;
                ' UpdateDrainedJunctionList applies the new state.
                Dictionary_UpdatedJunctionDrainingState(CrossedJctIndex) = Not .FillingDrainingIsJunctionDrained
                ' The arriving mass is shared equally over the other pipes: 4 lbm at a junction
                ' with 3 pipes and 1 arriving entry gives 2 lbm each. With no other pipe the share
                ' is 0.
                Dim NumNonIncomingPipes As Integer = .NumberOfPipes - Dictionary_CrossedJunction(CrossedJctIndex).Count
                Dim OutgoingMassPerPipe As Double
                If NumNonIncomingPipes > 0 Then
                    OutgoingMassPerPipe = TotalInflowMass / NumNonIncomingPipes
                Else
                    OutgoingMassPerPipe = 0
                End If
                ' Junction becoming drained: gas enters every non-incoming pipe as a new segment,
                ' whose interface sits one share's liquid-column length from the junction.
                If Not .FillingDrainingIsJunctionDrained Then
                    For k As Integer = 1 To .NumberOfPipes
                        Dim PipeIndex = .PipeIndex(k)
                        If Not List_IncomingPipeIndices.Contains(PipeIndex) Then
                            Dim NewVelocity As Double
                            Dim NewInterfaceLengthForward As Double
                            If .PipeIndexSigned(k) > 0 Then
                                ' The velocity points away from the junction. A share of 2 lbm,
                                ' area 0.1 ft2, density 62.4 and a time step of 0.01 s give 2 /
                                ' 0.0624 ≈ 32.05 ft/s, negative here, so the interface lands 0.32
                                ' ft short of the pipe end.
                                NewVelocity = (-OutgoingMassPerPipe) / (PipeObj(PipeIndex).Area(diaChangeEnum.diaSolverReduced) * PipeObj(PipeIndex).rho * SectioningData.TimeStep)
                                NewInterfaceLengthForward = PipeObj(PipeIndex).LengthTotalFeet + NewVelocity * SectioningData.TimeStep
                                ' New segments get ID 0 and receive real IDs when added to the
                                ' updated list at the end.
                                List_NewGasSegments.Add(New GasBubble.GasSegment(PipeIndex, False, PipeObj(PipeIndex).UpstreamJctIndex, True, PipeObj(PipeIndex).DownstreamJctIndex, NewInterfaceLengthForward, -1, NewVelocity, 0))
                            Else
                                ' For a pipe starting at the junction, the same magnitude is
                                ' positive, putting the interface 0.32 ft into the pipe in the
                                ' example above.
                                NewVelocity = OutgoingMassPerPipe / (PipeObj(PipeIndex).Area(diaChangeEnum.diaSolverReduced) * PipeObj(PipeIndex).rho * SectioningData.TimeStep)
                                NewInterfaceLengthForward = NewVelocity * SectioningData.TimeStep
                                List_NewGasSegments.Add(New GasBubble.GasSegment(PipeIndex, True, PipeObj(PipeIndex).UpstreamJctIndex, False, PipeObj(PipeIndex).DownstreamJctIndex, -1, NewInterfaceLengthForward, 0, NewVelocity))
                            End If
                        End If
                    Next
                Else
                    ' Junction becoming filled: in each non-incoming pipe, the segment connected
                    ' at that pipe's end is given an interface one share's length from the
                    ' junction, moving away from it.
                    For k As Integer = 1 To .NumberOfPipes
                        Dim PipeIndex = .PipeIndex(k)
                        If Not List_IncomingPipeIndices.Contains(PipeIndex) Then
                            Dim NewVelocity As Double
                            Dim NewInterfaceLengthForward As Double
                            If .PipeIndexSigned(k) > 0 Then
                                NewVelocity = (-OutgoingMassPerPipe) / (PipeObj(PipeIndex).Area(diaChangeEnum.diaSolverReduced) * PipeObj(PipeIndex).rho * SectioningData.TimeStep)
                                NewInterfaceLengthForward = PipeObj(PipeIndex).LengthTotalFeet + NewVelocity * SectioningData.TimeStep
                                Dim IndexToChange As Integer
                                ' Takes the first moved segment in the pipe that has a connected
                                ' downstream end. The index is the same in both lists, because the
                                ' updated list was copied from the moved one.
                                IndexToChange = List_MovedGasSegments.FindIndex(Function(GasSegment) GasSegment.DownstreamConnectedToJct = True And GasSegment.PipeIndex = PipeIndex)
                                List_UpdatedGasSegments(IndexToChange).DownstreamConnectedToJct = False
                                List_UpdatedGasSegments(IndexToChange).SetDownstreamGasInterfaceProperties(NewInterfaceLengthForward, NewVelocity)
                            Else
                                NewVelocity = OutgoingMassPerPipe / (PipeObj(PipeIndex).Area(diaChangeEnum.diaSolverReduced) * PipeObj(PipeIndex).rho * SectioningData.TimeStep)
                                NewInterfaceLengthForward = NewVelocity * SectioningData.TimeStep
                                Dim IndexToChange As Integer
                                IndexToChange = List_MovedGasSegments.FindIndex(Function(GasSegment) GasSegment.UpstreamConnectedToJct = True And GasSegment.PipeIndex = PipeIndex)
                                List_UpdatedGasSegments(IndexToChange).UpstreamConnectedToJct = False
                                List_UpdatedGasSegments(IndexToChange).SetUpstreamGasInterfaceProperties(NewInterfaceLengthForward, NewVelocity)
                            End If
                        End If
                    Next
                End If
            End With
        Next
        ' Removals and additions wait until every junction is processed, so the positions found by
        ' IndexOf and FindIndex stay valid during the loop.
        For Each GasSegmentID In List_ClosedGasSegments
            List_UpdatedGasSegments.RemoveAll(Function(GasSegment) GasSegment.GasSegmentID = GasSegmentID)
        Next
        For Each newGasSegment In List_NewGasSegments
            Call AddGasSegmentToList(List_UpdatedGasSegments, newGasSegment)
        Next
        ' The drained list is rebuilt, and junction flags are written, only after every segment
        ' change above.
        Return (List_UpdatedGasSegments, UpdateDrainedJunctionList(Dictionary_UpdatedJunctionDrainingState))
    End Function

    ''' <summary>
    ''' Detects liquid still flowing into a liquid-filled junction of three or more pipes from a
    ''' pipe the gas did not arrive through. The flag list is reset on every call, and junctions
    ''' with two or fewer pipes or already drained return False.
    ''' </summary>
    Private Function CheckJunction_FillDrainTwoPhaseCondition(ByVal JctIndex As Integer, ByVal List_IncomingPipeIndices As List(Of Integer), ByRef List_FlaggingPipeIndices As List(Of Integer)) As Boolean
        List_FlaggingPipeIndices = New List(Of Integer)
        If JctObj(JctIndex).NumberOfPipes <= 2 Then
            Return False
        ElseIf JctObj(JctIndex).FillingDrainingIsJunctionDrained Then
            Return False
        Else
            With JctObj(JctIndex)
                For j As Integer = 1 To .NumberOfPipes
                    Dim PipeIndex As Integer
                    PipeIndex = .PipeIndex(j)
                    If Not List_IncomingPipeIndices.Contains(PipeIndex) Then
                        If .PipeIndexSigned(j) > 0 Then
                            ' Pipe ending at the junction: positive flow at its last station
                            ' counts as inflow.
                            If PipeObj(PipeIndex).FlowUpSecNew(PipeObj(PipeIndex).NSections) > 0 Then
                                List_FlaggingPipeIndices.Add(PipeIndex)
                            End If
                        Else
                            ' Pipe starting at the junction: negative flow at station 0 counts as
                            ' inflow.
                            If PipeObj(PipeIndex).FlowUpSecNew(0) < 0 Then
                                List_FlaggingPipeIndices.Add(PipeIndex)
                            End If
                        End If
                    End If
                Next
            End With
        End If
        If List_FlaggingPipeIndices.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Applies each toggled state to its junction and to a copy of the working drained list, then
    ''' returns that list sorted ascending.
    ''' </summary>
    Private Function UpdateDrainedJunctionList(ByVal Dictionary_ChangedJunction As Dictionary(Of Integer, Boolean)) As List(Of Integer)
        Dim List_BubbleDrainedJunctionIndex As New List(Of Integer)
        Dim List_CrossedJunctionIndex As List(Of Integer)
        List_CrossedJunctionIndex = Dictionary_ChangedJunction.Keys.ToList
        List_BubbleDrainedJunctionIndex.AddRange(List_WorkingDrainedJunctions)
        For Each CrossedJunctionIndex In List_CrossedJunctionIndex
            ' Air valves that fill again drop to zone 0, which IsJunctionVentable treats as not
            ' ventable.
            JctObj(CrossedJunctionIndex).FillingDrainingIsJunctionDrained = Dictionary_ChangedJunction(CrossedJunctionIndex)
            If JctObj(CrossedJunctionIndex).JctType = JunctionType.iAirValve Then
                If Not JctObj(CrossedJunctionIndex).FillingDrainingIsJunctionDrained Then
                    JctObj(CrossedJunctionIndex).JAirValve.Zone = 0
                End If
            End If
            If Dictionary_ChangedJunction(CrossedJunctionIndex) Then 'Junctions now drained
                List_BubbleDrainedJunctionIndex.Add(CrossedJunctionIndex)
                ' Stores the pressure from before this step's commit; SetDrainedJunctionStatus
                ' overwrites it once the new pressure is current.
                JctObj(CrossedJunctionIndex).FillingDrainingGasPressure = Current_GasPressurePSIA
            Else 'Junctions now filled
                ' Remove deletes only the first occurrence.
                List_BubbleDrainedJunctionIndex.Remove(CrossedJunctionIndex)
                JctObj(CrossedJunctionIndex).FillingDrainingGasPressure = 0 'We will remove stored gas pressure to account for this junction no longer draining gas
            End If
        Next

        Return List_BubbleDrainedJunctionIndex.OrderBy(Function(x) x).ToList
    End Function

    ''' <summary>
    ''' Polytropic update from the solved pressure. With index 1, doubling the pressure doubles the
    ''' density and halves the volume.
    ''' </summary>
    Private Sub UpdateNextGasProperties()
        Next_GasDensityLBM_FT3 = Current_GasDensityLBM_FT3 * (Next_GasPressurePSIA / Current_GasPressurePSIA) ^ (1 / Gas_CompressionExpansionPolytropicIndex)
        Next_GasVolumeFT3 = Current_GasVolumeFT3 * (Current_GasPressurePSIA / Next_GasPressurePSIA) ^ (1 / Gas_CompressionExpansionPolytropicIndex)
    End Sub

#End Region

#Region "Solver Functions"

    ''' <summary>
    ''' Finds the Next pressure at which GasVolumeResidual is zero. Trial pressures come from the
    ''' root finder, starting at the current pressure and bounded by the solver's minimum and
    ''' maximum pressure limits.
    ''' </summary>
    Public Sub SolveNextGasMovement()
        Dim K1 As Double = 1.0E-06
        Dim XL As Double = SolveMod.MinPressureLimit
        Dim XU As Double = SolveMod.MaxPressureLimit
        Dim X0 As Double = Current_GasPressurePSIA
        Dim Tol As Double = 0.5
        Dim ToleranceRelax As Double = 0.05
        Dim retCode As CommonRootFinders.RootFinderErrorEnum
        Dim FX As Double
        Dim NextGasPressureBrent As New CommonRootFinders.Brent(X0, Tol, ToleranceRelax, XL, XU, 1000, K1)
        Do
            X0 = NextGasPressureBrent.GetNextEvaluation
            Try
                ' Each evaluation also overwrites interface velocities and stored vent flows.
                FX = GasVolumeResidual(X0)
                NextGasPressureBrent.AddEvaluation(X0, FX)
            Catch
                ' A trial whose evaluation throws is reported as errored rather than ending the
                ' search.
                NextGasPressureBrent.AddErroredEvaluation(X0)
            End Try
        Loop Until NextGasPressureBrent.IterationComplete(retCode)
        ' A failed search flags a convergence error, but the last trial pressure is still used.
        If Not retCode = CommonRootFinders.RootFinderErrorEnum.none Then
            SolveMod.SolverError = SolveMod.SolverErrorEnum.FILLING_DRAINING_CONVERGENCE_ERROR
        End If
        ' X0 is the last pressure tried, so the velocities and vent flows stored during that
        ' evaluation belong to the pressure kept here.
        Next_GasPressurePSIA = X0
        Call UpdateNextGasProperties()
    End Sub

    ''' <summary>
    ''' Volume balance for one trial pressure: the polytropic change in gas volume minus one time
    ''' step of volume flow from moving interfaces and vents. With index 1, 10 ft3 of gas at 20 psia
    ''' tried at 25 psia changes by (0.8 - 1) × 10 = -2 ft3.
    ''' </summary>
    Private Function GasVolumeResidual(ByVal NextGasPressure_Guess As Single) As Single
        Dim Residual As Single = 0
        Dim NetVolumeInterfaceMovement As Single = 0
        Dim VentedVolume As Single = 0
        Dim ComprExpVolume As Single = 0
        Dim NextGasDensity_Guess As Single = 0
        'Compute Next Bubble Density
        NextGasDensity_Guess = Current_GasDensityLBM_FT3 * (NextGasPressure_Guess / Current_GasPressurePSIA) ^ (1 / Gas_CompressionExpansionPolytropicIndex)
        'Compute ComprExpVolume
        ComprExpVolume = ((Current_GasPressurePSIA / NextGasPressure_Guess) ^ (1 / Gas_CompressionExpansionPolytropicIndex) - 1) * Current_GasVolumeFT3

        'Compute Change in Interface Locations
        NetVolumeInterfaceMovement = CSng(Compute_NetVolumeInterfaceMovement(NextGasPressure_Guess))

        'Compute Effect of Vented Volume
        VentedVolume = ComputeVentedVolumeFlowEffect(NextGasPressure_Guess, NextGasDensity_Guess)

        'Summation of these effects
        Residual = ComprExpVolume - SectioningData.TimeStep * (NetVolumeInterfaceMovement + VentedVolume)

        Return Residual
    End Function

    ''' <summary>
    ''' Sums the liquid volume flow at every free interface for the trial pressure. As a side effect
    ''' it stores each interface's velocity, the flow divided by the reduced area. Segments with
    ''' both ends at junctions contribute nothing.
    ''' </summary>
    Private Function Compute_NetVolumeInterfaceMovement(ByVal NextGasPressure_Guess As Double) As Double

        Dim NetInterfaceVolumeChange As Double = 0
        ' Keeps segments with at least one free end.
        Dim List_GasSegmentsNotFilled = List_WorkingGasSegments.Where(Function(x) x.UpstreamConnectedToJct = False Or x.DownstreamConnectedToJct = False).ToList

        For Each GasSegment In List_GasSegmentsNotFilled
            With PipeObj(GasSegment.PipeIndex)
                Dim TempStation As Integer
                If GasSegment.UpstreamConnectedToJct = False Then
                    TempStation = GasSegment.GasInterface_Upstream.Station
                    ' The upstream interface uses values at the station after its own, which is
                    ' its first gas-side station, together with the difference between .cp there
                    ' and the trial pressure.
                    Dim LiquidPressureWaveDifference As Double = .cp(TempStation + 1) - NextGasPressure_Guess
                    Dim LiquidVolumeToGasBubble As Double = LiquidPressureWaveDifference / (.BP(TempStation + 1) * .rho)
                    GasSegment.GasInterface_Upstream.PreviousVelocityFPS = LiquidVolumeToGasBubble / .Area(diaChangeEnum.diaSolverReduced)
                    ' Positive flow moves this interface downstream and shrinks the gas, hence the
                    ' subtraction.
                    NetInterfaceVolumeChange -= LiquidVolumeToGasBubble
                End If
                If GasSegment.DownstreamConnectedToJct = False Then
                    TempStation = GasSegment.GasInterface_Downstream.Station
                    ' The downstream interface uses the station before its own, which is its last
                    ' gas-side station, together with the trial pressure minus .CM there.
                    Dim LiquidPressureWaveDifference As Double = NextGasPressure_Guess - .CM(TempStation - 1)
                    Dim LiquidVolumeToGasBubble As Double = LiquidPressureWaveDifference / (.BM(TempStation - 1) * .rho)
                    GasSegment.GasInterface_Downstream.PreviousVelocityFPS = LiquidVolumeToGasBubble / .Area(diaChangeEnum.diaSolverReduced)
                    ' Positive flow moves this interface downstream and enlarges the gas, hence
                    ' the addition.
                    NetInterfaceVolumeChange += LiquidVolumeToGasBubble
                End If
            End With
        Next
        Return NetInterfaceVolumeChange
    End Function

    ''' <summary>
    ''' Sums vent mass flow over every drained junction that can vent and converts it to a volume
    ''' flow with the trial gas density. Each vent's flow is stored through StoreVentFlowRate on
    ''' every evaluation, so the values left are those of the last trial.
    ''' </summary>
    Private Function ComputeVentedVolumeFlowEffect(ByVal NextGasPressure_Guess As Single, ByVal NextGasDensity_Guess As Single) As Single
        Dim VentedVolumeFlowrate As Single = 0
        Dim VentedVolume As Single = 0
        Dim List_VentIndex = List_WorkingDrainedJunctions.Where(Function(x) IsJunctionVentable(x)).ToList
        If List_VentIndex.Count > 0 Then
            For Each VentIndex In List_VentIndex
                Dim AtmPressure As Single
                Dim AtmDensity As Single
                Dim PressureRatio As Single
                Dim InversePressureRatio As Single
                Dim CdA As Single
                Dim VentFlowrate As Single
                AtmPressure = GetVentPressureSetpoint(VentIndex)
                AtmDensity = GetVentDensity(VentIndex, AtmPressure)
                ' Bubble pressure over outside pressure. Below 1, the outside pressure and density
                ' drive the formula with a negative sign; otherwise the bubble's own pressure and
                ' density drive it with a positive sign.
                PressureRatio = NextGasPressure_Guess / AtmPressure
                InversePressureRatio = 1 / PressureRatio
                CdA = GetVentCdA(VentIndex, PressureRatio, NextGasDensity_Guess)
                If PressureRatio < 1 Then 'Outflow 
                    ' Flow is choked when the ratio is below the critical ratio, and then it no
                    ' longer depends on the ratio. With k = 1.4 (critical 0.528), a 10 psia bubble
                    ' against 14.7 psia gives 0.68 and takes the ratio-dependent formula, while 6
                    ' psia gives 0.41 and takes the choked one.
                    If PressureRatio < Gas_CriticalPressureRatio Then
                        VentFlowrate = -CdA * Math.Sqrt(Gas_IsentropicExpansionFactor * AtmPressure * AtmDensity * (2 / (Gas_IsentropicExpansionFactor + 1)) ^ ((Gas_IsentropicExpansionFactor + 1) / (Gas_IsentropicExpansionFactor - 1)))
                    Else
                        VentFlowrate = -CdA * Math.Sqrt(2 * AtmPressure * AtmDensity * (Gas_IsentropicExpansionFactor / (Gas_IsentropicExpansionFactor - 1)) _
                                 * (PressureRatio ^ (2 / Gas_IsentropicExpansionFactor) - PressureRatio ^ ((Gas_IsentropicExpansionFactor + 1) / Gas_IsentropicExpansionFactor)))
                    End If
                Else 'Inflow into Bubble
                    ' The inverse ratio plays the same role when the bubble is at the higher
                    ' pressure: 30 psia against 14.7 psia gives 0.49, below 0.528, so the choked
                    ' formula is used.
                    If InversePressureRatio < Gas_CriticalPressureRatio Then
                        VentFlowrate = CdA * Math.Sqrt(Gas_IsentropicExpansionFactor * NextGasPressure_Guess * NextGasDensity_Guess * (2 / (Gas_IsentropicExpansionFactor + 1)) ^ ((Gas_IsentropicExpansionFactor + 1) / (Gas_IsentropicExpansionFactor - 1)))
                    Else
                        VentFlowrate = CdA * Math.Sqrt(2 * NextGasPressure_Guess * NextGasDensity_Guess * (Gas_IsentropicExpansionFactor / (Gas_IsentropicExpansionFactor - 1)) _
                                 * (InversePressureRatio ^ (2 / Gas_IsentropicExpansionFactor) - InversePressureRatio ^ ((Gas_IsentropicExpansionFactor + 1) / Gas_IsentropicExpansionFactor)))
                    End If
                End If
                VentedVolumeFlowrate += VentFlowrate
                Call StoreVentFlowRate(VentIndex, VentFlowrate)
            Next
        End If
        ' With no ventable junction the sum stays 0, and so does the volume.
        VentedVolume = VentedVolumeFlowrate / (NextGasDensity_Guess)
        Return VentedVolume
    End Function

    ''' <summary>
    ''' Only air valves keep the value; other junction types ignore it.
    ''' </summary>
    Private Sub StoreVentFlowRate(ByVal VentIndex As Integer, ByVal VentFlowrate As Single)
        'LAST FLOWIN could be negative actually, particularly if gas is regenerating
        'Store this flow for possible inclusion in FillExpelVent Later

        Select Case JctObj(VentIndex).JctType
            Case JunctionType.iAirValve
                JctObj(VentIndex).JAirValve.LastFlowIn = VentFlowrate
            Case Else
        End Select

    End Sub

    ''' <summary>
    ''' Ideal-gas density of the outside gas at the given pressure, using the bubble's gas constant
    ''' and the junction's external temperature.
    ''' </summary>
    Private Function GetVentDensity(ByVal VentIndex As Integer, ByVal AtmosphericPressure As Single) As Single
        Dim GasTemperature As Single
        Select Case JctObj(VentIndex).JctType
            Case JunctionType.iAirValve
                GasTemperature = JctObj(VentIndex).JAirValve.GasExternalTemperatureR
            Case Else
                GasTemperature = JctObj(VentIndex).SpecificJunctionType.FillingDrainingExternalTemperatureSolver()
        End Select
        Return AtmosphericPressure / (GasTemperature * Gas_SpecificGasConstant)
    End Function

    ''' <summary>
    ''' Outside pressure a vent works against, chosen by junction type. Known-pressure junctions
    ''' read their control parameter at the previous time level.
    ''' </summary>
    Private Function GetVentPressureSetpoint(ByVal VentIndex As Integer) As Single
        Dim AtmosphericPressure As Single
        Dim PreviousTime As Single = CurrentTime - SectioningData.TimeStep
        Select Case JctObj(VentIndex).JctType
            Case JunctionType.iAirValve
                AtmosphericPressure = JctObj(VentIndex).JAirValve.GasExternalPressurePSIA
            Case JunctionType.iPresKnown
                Select Case JctObj(VentIndex).JPresKnown.Stagnation
                    Case 0 'No
                        ' Stagnation setting 0: the controlled pressure is used directly.
                        AtmosphericPressure = GetControlParameterValue(VentIndex, PreviousTime, JctObj(VentIndex).JPresKnown.PressureSolver)
                    Case 1 'Upstream
                        Dim PipeIndex = JctObj(VentIndex).PipeIndex(1)
                        ' Stagnation setting 1: the pressure is converted at the end station of
                        ' the junction's first pipe, which is NSections if that pipe ends here and
                        ' 0 if it starts here.
                        Dim nSec = If(JctObj(VentIndex).PipeIndexSigned(1) > 0, PipeObj(PipeIndex).NSections, 0)
                        AtmosphericPressure = GetStagnationPressure(GetControlParameterValue(VentIndex, PreviousTime, JctObj(VentIndex).JPresKnown.PressureSolver), PipeIndex, nSec)
                    Case Else
                End Select
            ' Valve-like junctions use their back pressure.
            Case JunctionType.iValve, JunctionType.iBV_FCV, JunctionType.iReliefValve
                AtmosphericPressure = JctObj(VentIndex).SpecificJunctionType.BackPressuresolver
            Case JunctionType.iSpray
                AtmosphericPressure = JctObj(VentIndex).JSpray.ExitPressureSolver
            Case Else
        End Select
        Return AtmosphericPressure
    End Function

    ''' <summary>
    ''' Effective discharge area for one vent. Air valves compute it from the pressure ratio and gas
    ''' density.
    ''' </summary>
    Private Function GetVentCdA(ByVal VentIndex As Integer, ByVal PressureRatio As Single, ByVal GasDensity As Single) As Single
        Dim PreviousTime As Single = CurrentTime - SectioningData.TimeStep
        Dim OpenPercent As Single
        Dim V As Single
        Select Case JctObj(VentIndex).JctType
            Case JunctionType.iAirValve
                Return JctObj(VentIndex).JAirValve.GetCdAForFillingDraining(PressureRatio, GasDensity)
            Case JunctionType.iValve
                ' With percent-dependent values and a Cv or Kv loss type, the stored CdA is scaled
                ' by the current open percentage; other loss types return it unscaled.
                If JctObj(VentIndex).JValve.PctDependentValues = AlternativeOptionEnum.UseAlternativeOption Then
                    Select Case JctObj(VentIndex).JValve.LossType
                        Case LossTypeEnum.LossType_CV
                            V = JctObj(VentIndex).JValve.SteadyCv
                        Case LossTypeEnum.LossType_KV
                            V = JctObj(VentIndex).JValve.SteadyKv
                        Case Else
                            Return JctObj(VentIndex).JValve.FillingDrainingCdASolver
                    End Select
                    ' The open percentage is handed over as a fraction and turned back into a
                    ' percent. For example, 80 % open is passed as 0.8, and a returned 0.5 becomes
                    ' 50 %, so a CdA of 0.02 becomes 0.01.
                    OpenPercent = GetControlParameterValue(VentIndex, CurrentTime, JctObj(VentIndex).JValve.GetOpenPctFromCV(V) / 100) * 100
                    Return JctObj(VentIndex).JValve.FillingDrainingCdASolver * OpenPercent / 100
                Else
                    Return JctObj(VentIndex).JValve.FillingDrainingCdASolver
                End If
            Case Else
                Return JctObj(VentIndex).SpecificJunctionType.FillingDrainingCdASolver
        End Select
    End Function

    ''' <summary>
    ''' Decides whether a drained junction vents gas. Any path that reaches End Select without a
    ''' Return yields False, so a valve that is not an exit type, or a relief valve that is not a
    ''' ventable buckling type, does not vent.
    ''' </summary>
    Private Function IsJunctionVentable(ByVal VentIndex As Integer) As Boolean
        Select Case JctObj(VentIndex).JctType
            Case JunctionType.iPresKnown, JunctionType.iSpray
                Return JctObj(VentIndex).SpecificJunctionType.FillingDrainingVentable
            Case JunctionType.iValve, JunctionType.iBV_FCV
                If SolveMod.Is_Exit_Type(VentIndex) Then
                    Return JctObj(VentIndex).SpecificJunctionType.FillingDrainingVentable
                End If
            Case JunctionType.iAirValve
                ' Air valves vent in any zone except 0, the zone UpdateDrainedJunctionList sets
                ' when the valve refills.
                Return Not (JctObj(VentIndex).JAirValve.Zone = 0)
            Case JunctionType.iReliefValve
                ' A ventable buckling relief valve vents only while its transient state is open.
                If JctObj(VentIndex).JReliefValve.ValveType = ReliefValveTypeEnum.iBuckling AndAlso JctObj(VentIndex).SpecificJunctionType.FillingDrainingVentable Then
                    Return JctObj(VentIndex).JReliefValve.TransientState = OpenClosedStateEnum.OpenEnum
                End If
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Builds the same report as AddExceptionMessageToIterateForm as one string, with each line
    ''' ending in CRLF; CrossedJunctionUpdate uses it as the exception message.
    ''' </summary>
    Public Function GetFillingDrainingTwoPhaseError(ByVal jctIndex As Integer, ByVal List_GasPipeIndices As List(Of Integer), ByVal List_LiquidPipeIndices As List(Of Integer)) As String
        Dim ErrorMessage As String = $"Junction {"J" & JctObj(jctIndex).Number.ToString} encountered simultaneous gas and liquid inflow via Pipes:{vbCrLf}"
        For Each gasPipeIndex In List_GasPipeIndices
            ErrorMessage &= $"{"P" & PipeObj(gasPipeIndex).Number}: Gas Inflow{vbCrLf}"
        Next
        For Each liquidPipeIndex In List_LiquidPipeIndices
            ErrorMessage &= $"{"P" & PipeObj(liquidPipeIndex).Number}: Liquid Inflow{vbCrLf}"
        Next
        Return ErrorMessage
    End Function

#End Region

End Class
