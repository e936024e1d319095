''' <summary>
''' The model's force sets. A force set is a named, numbered (ID) run of pipes along a flow path
''' (Pipes: the pipe numbers in order, read from the project's [FORCE SET n] sections). Its force
''' (lbf) is the one the liquid puts on that run of pipe, positive along the path (from its first
''' pipe to its last): the unbalanced pressure force at its two ends, (p·A) at the end less (p·A) at
''' the start, with gauge static pressures; the momentum term, ṁV at the end less ṁV at the start;
''' and the friction the liquid puts on the walls along the path. In a steady flow the three add
''' up to nothing; a pressure wave inside the run unbalances them. The solver computes them at each
''' step from the pipes' station values, the output file keeps them with each step written.
''' </summary>
Partial Public Module Pipe_Mod

    ''' <summary>Units conversion: lbm-ft/lbf-s2.</summary>
    Private Const Gc As Double = 32.174

    ''' <summary>The model's force sets.</summary>
    Public ForceSetManager As New ForceSetManagerType

    ''' <summary>The model's force sets, 1-based as the project numbers them.</summary>
    Public Class ForceSetManagerType

        ''' <summary>The force sets; index 0 is unused.</summary>
        Public ForceSets As ForceSet() = {Nothing}

        Default Public ReadOnly Property Item(Index As Integer) As ForceSet
            Get
                Return ForceSets(Index)
            End Get
        End Property

        ''' <summary>The number of force sets.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Return ForceSets.Length - 1
            End Get
        End Property

        ''' <summary>The index of the force set numbered ID; 0 when there is none.</summary>
        Public Function GetForceSetIndexFromID(ID As Integer) As Integer
            For i = 1 To Count
                If ForceSets(i).ID = ID Then Return i
            Next
            Return 0
        End Function

        ''' <summary>Lays each force set's flow path over the pipes, at the start of a run.</summary>
        Public Sub SetAllForceSetFlowPaths()
            For i = 1 To Count
                ForceSets(i).SetFlowPath()
            Next
        End Sub

    End Class

    ''' <summary>A named, numbered run of pipes along a flow path, and its force.</summary>
    Public Class ForceSet
        Public ID As Integer
        Public ForceSetName As String = ""
        ''' <summary>The pipe numbers along the path, in order.</summary>
        Public Pipes As Integer() = {}

        ' The path: each pipe's index and its direction along the path (1 as the pipe runs, -1 against).
        Private PathPipes As Integer()
        Private PathDirections As Integer()

        ''' <summary>The force's parts at the step the solver holds (lbf).</summary>
        Public PressureForce As Double, MomentumForce As Double, FrictionForce As Double

        ' The total force at each step of the run (time, lbf) until FinalizeAllForceCalcs.
        Private ReadOnly StepForces As New List(Of Tuple(Of Double, Double))
        ''' <summary>The run's largest and smallest total force (lbf) and their times (s).</summary>
        Public MaxForce As Double, MinForce As Double, TimeOfMax As Double, TimeOfMin As Double

        ''' <summary>
        ''' Lays the path over the pipes: a pipe runs along the path when its downstream junction
        ''' is the one it shares with the next pipe (or its upstream junction the one it shares with
        ''' the pipe before); a set of one pipe runs as the pipe does. Clears the run's forces.
        ''' </summary>
        Public Sub SetFlowPath()
            Dim N = Pipes.Length
            ReDim PathPipes(N - 1), PathDirections(N - 1)
            For k = 0 To N - 1
                PathPipes(k) = PipeIndexFromTag(Pipes(k))
            Next
            For k = 0 To N - 1
                Dim P = PipeObj(PathPipes(k))
                If k > 0 Then
                    Dim Joint = If(PathDirections(k - 1) > 0, PipeObj(PathPipes(k - 1)).DownstreamJctIndex, PipeObj(PathPipes(k - 1)).UpstreamJctIndex)
                    PathDirections(k) = If(P.DownstreamJctIndex = Joint, -1, 1)
                ElseIf N > 1 Then
                    Dim [Next] = PipeObj(PathPipes(1))
                    PathDirections(k) = If(P.UpstreamJctIndex = [Next].UpstreamJctIndex OrElse P.UpstreamJctIndex = [Next].DownstreamJctIndex, -1, 1)
                Else
                    PathDirections(k) = 1
                End If
            Next
            StepForces.Clear()
        End Sub

        ''' <summary>Computes the force's parts from the pipes' station values and keeps the total at Time.</summary>
        Public Sub CalcForce(Time As Double)
            If PathPipes Is Nothing Then SetFlowPath()
            Dim Last = PathPipes.Length - 1
            Dim StartPipe = PathPipes(0), EndPipe = PathPipes(Last)
            Dim StartStation = If(PathDirections(0) > 0, 0, PipeObj(StartPipe).NSections)
            Dim EndStation = If(PathDirections(Last) > 0, PipeObj(EndPipe).NSections, 0)
            PressureForce = EndForce(EndPipe, EndStation, False) - EndForce(StartPipe, StartStation, False)
            MomentumForce = PathDirections(Last) * EndForce(EndPipe, EndStation, True) - PathDirections(0) * EndForce(StartPipe, StartStation, True)
            FrictionForce = 0
            For k = 0 To Last
                With PipeObj(PathPipes(k))
                    Dim A = .Area(diaChangeEnum.diaSolverReduced)
                    For i = 1 To .NSections
                        ' The reach's friction drop R·Q|Q| (psi) over the pipe's area, along the flow.
                        Dim Q = (.FlowSecNew(i - 1) + .FlowSecNew(i)) / 2
                        FrictionForce += PathDirections(k) * .RSec(i) * Q * Math.Abs(Q) * A * 144
                    Next
                End With
            Next
            StepForces.Add(Tuple.Create(Time, PressureForce + MomentumForce + FrictionForce))
        End Sub

        ''' <summary>At a station: the gauge static pressure times the area (lbf), or with Momentum ṁV = Q|Q|/(ρAg) (lbf, along the pipe).</summary>
        Private Shared Function EndForce(Pipe As Integer, Station As Integer, Momentum As Boolean) As Double
            With PipeObj(Pipe)
                Dim A = .Area(diaChangeEnum.diaSolverReduced)
                Dim Q = .FlowSecNew(Station)
                If Momentum Then Return Q * Math.Abs(Q) / (.rho * A * Gc)
                Dim Elevation = If(.ZSec IsNot Nothing AndAlso .ZSec.Length > Station, .ZSec(Station), 0)
                Dim StaticPressure = .PStagSecNew(Station) - .AP * Q * Q
                Return (StaticPressure - GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, Elevation)) * A * 144
            End With
        End Function

        ''' <summary>The run's extremes of the total force, from the steps kept.</summary>
        Public Sub FinalizeForces()
            If StepForces.Count = 0 Then Return
            Dim Max = StepForces.OrderByDescending(Function(S) S.Item2).First, Min = StepForces.OrderBy(Function(S) S.Item2).First
            MaxForce = Max.Item2 : TimeOfMax = Max.Item1
            MinForce = Min.Item2 : TimeOfMin = Min.Item1
            StepForces.Clear()
        End Sub

    End Class

    ''' <summary>Computes every force set's force at the step the solver holds.</summary>
    Public Sub CalcForceOutputValuesForCurrentTimeStep(CurrentStep As Long, CurrentTime As Single)
        For i = 1 To ForceSetManager.Count
            ForceSetManager(i).CalcForce(CurrentTime)
        Next
    End Sub

    ''' <summary>At the end of a run: each force set's largest and smallest force over it.</summary>
    Public Sub FinalizeAllForceCalcs()
        For i = 1 To ForceSetManager.Count
            ForceSetManager(i).FinalizeForces()
        Next
    End Sub

End Module

Partial Public Module Units_Mod

    ''' <summary>The factor that turns a force in lbf into Units.</summary>
    Public Function Convert_From_lbf(Units As String) As Double
        Select Case If(Units, "").Trim.ToLowerInvariant
            Case "", "lbf" : Return 1
            Case "n" : Return 4.4482216
            Case "kn" : Return 0.0044482216
            Case "kgf" : Return 0.45359237
            Case Else : Throw New ArgumentException($"Unknown units '{Units}'.")
        End Select
    End Function

End Module
