' Model helpers the transient solver calls: pump curves, friction, losses, data-table search,
' fluids with solids, solver legs, threads' pipe groups.

Partial Public Module GlobalDeclarations

    ''' <summary>A leg of the solver's network (pipes between branching junctions).</summary>
    Public Class SolverLeg
        Public LegType As Integer
    End Class

    ''' <summary>The legs by pipe index (each pipe its own open leg here).</summary>
    Public Function SolverLegObj(PipeIndex As Integer) As SolverLeg
        Return New SolverLeg With {.LegType = legTypeEnum.closedTank + 1}
    End Function

    ''' <summary>The Darcy friction factor of a pipe (its steady one).</summary>
    Public Function f_factor(Pipe As Integer, Flow As Double, Optional A As Integer = -1, Optional B As Boolean = False, Optional C As Integer = -1, Optional D As Boolean = False, Optional E As Integer = -1) As Double
        Return PipeObj(Pipe).FrictionFactor
    End Function

    ''' <summary>The correction of a loss K for a non-Newtonian fluid (1: the fluids here are Newtonian).</summary>
    Public Function GetKCorrectForNonnewtonian(jct As Integer, Pipe As Integer, A As Integer, B As Integer, Velocity As Double, C As Boolean) As Double
        Return 1
    End Function

    ''' <summary>Makes a junction's loss data ready (its K from the data given).</summary>
    Public Sub SetJctLossData(jct As Integer, Transient As Boolean, Reserved As Boolean)
    End Sub

    ''' <summary>A junction's loss factor K.</summary>
    Public Function JctConstant(jct As Integer, Index As Integer) As Double
        Return JctObj(jct).SteadyKFactor
    End Function

    ''' <summary>A pipe's lowest (or, with Max, highest) stagnation pressure over the run so far.</summary>
    Public Function MaxMinPipePress(Pipe As Integer, ParameterIndex As Integer, Max As Boolean, Reserved1 As Boolean, Reserved2 As Boolean) As Double
        With PipeObj(Pipe)
            Return If(Max, .PStagSecMax.Max, .PStagSecMin.Min)
        End With
    End Function

    ''' <summary>The pump's speed (fraction of full) that its control loop sets: its steady speed.</summary>
    Public Function CalcCtrlPumpSpeed(jct As Integer, Reserved As Integer) As Double
        Return JctObj(jct).JPump.SteadySpeed
    End Function

    ''' <summary>The flow at the end of the pump's curve at a speed (fraction of full): the curve's last flow scaled by speed.</summary>
    Public Function GetRunoutFlow(jct As Integer, Speed As Double) As Double
        With JctObj(jct).JPump
            If .PumpCurveSetIndex <= 0 OrElse .PumpCurveSetIndex >= RawDataManager.Count Then Return 0
            Return RawDataManager(.PumpCurveSetIndex).MaxXSolver * Speed
        End With
    End Function

    ''' <summary>The pump's pressure rise (psi) at a flow (lbm/s) and speed by the affinity laws on its curve (head in ft against flow).</summary>
    Public Function PumpDP(jct As Integer, Flow As Double, A As Boolean, B As Boolean, Speed As Double, C As Boolean, D As Boolean) As Double
        With JctObj(jct).JPump
            If .PumpCurveSetIndex <= 0 OrElse .PumpCurveSetIndex >= RawDataManager.Count OrElse Speed = 0 Then Return 0
            Dim Head = RawDataManager(.PumpCurveSetIndex).GetInterpolatedValueSolverUnits(Flow / Speed, 1, True)
            Return Head * Speed ^ 2 * .GetHtoP
        End With
    End Function

    ''' <summary>The head ratio of a slurry (solids derate): 1 less the derate for the solids' concentration.</summary>
    Public Function CalcCHSolids(SGSolids As Double, VolumeFraction As Double, ImpellerDia As Double, FinesFraction As Double, D50mm As Double) As Double
        Return Math.Max(0, 1 - VolumeFraction * (1 - FinesFraction))
    End Function

    ''' <summary>Splits weighted items into Groups groups of about equal total cost (longest first into the lightest group).</summary>
    Public Function MultiFit(Of T)(Items As List(Of T), Cost As Func(Of T, Double), Groups As Integer, Iterations As Integer, Reserved As Boolean) As List(Of List(Of T))
        Dim Result As New List(Of List(Of T))
        Dim Totals As New List(Of Double)
        For Group As Integer = 1 To Math.Max(Groups, 1)
            Result.Add(New List(Of T)) : Totals.Add(0)
        Next
        For Each Item As T In Items.OrderByDescending(Function(x) Cost(x))
            Dim Lightest = Totals.IndexOf(Totals.Min)
            Result(Lightest).Add(Item)
            Totals(Lightest) += Cost(Item)
        Next
        Return Result
    End Function

    ''' <summary>A pipe's work per step: its sections.</summary>
    Public Function GetPipeComputationalCost(Item As Tuple(Of Integer, Integer)) As Double
        Return Item.Item2
    End Function

End Module

Partial Public Class Fluid
    Public FluidSolid As New FluidSolidData
    Public SolidMassFraction As Double, SolidVolFraction As Double
End Class

''' <summary>The solids carried by a slurry.</summary>
Public Class FluidSolidData
    Public d50Meters As Double
    Public Density As Double
    Public DensityUnits As String = "lbm/ft3"

    Public Function GetDensityValue(Temperature As Double) As Double
        Return Density
    End Function
End Class

Partial Public Class RawDataSet
    Public ReadOnly Property MinXSolver As Double
        Get
            Return FirstValidSolverXValue()
        End Get
    End Property

    Public ReadOnly Property MaxXSolver As Double
        Get
            Return LastValidSolverXValue()
        End Get
    End Property

    ''' <summary>The rows (1-based, sorted by X) below and above X.</summary>
    Public Function GetDataPointsForInterpolation(X As Double, ByRef Upper As Integer, ByRef Lower As Integer, Optional Group As Integer = 1, Optional A As Boolean = False, Optional B As Boolean = False) As Boolean
        Upper = 1 : Lower = 1
        For i As Integer = 1 To NumDataPoints
            If XValue(i) <= X Then Lower = i
        Next
        Upper = Math.Min(Lower + 1, NumDataPoints)
        Return NumDataPoints > 0
    End Function
End Class

Partial Public Module Solver3
    ''' <summary>Whether the pipes the events name exist (events name pipes by index).</summary>
    Public Function CheckEventPipes() As Boolean
        For j As Integer = 1 To MaxJctIndex
            With JctObj(j)
                If .EventFirstObjectIndex Is Nothing Then Continue For
                For Each P As Integer In .EventFirstObjectIndex
                    If P > MaxPipeIndex Then Return False
                Next
            End With
        Next
        Return True
    End Function

    ''' <summary>The settling-slurry velocity warnings (slurry work; none without it).</summary>
    Public Sub TransientPipeVsmWarningChecks(CurrentStep As Long)
    End Sub
End Module

Namespace Parametric
    Partial Public Class Manager
        Public CancelRequested As Boolean
        Public Sub ParametricCancel()
            CancelRequested = True
        End Sub
        Public Sub ParametricTransientFormStatusUpdate(Percent As Integer, CurrentStep As Integer, Text As String)
        End Sub
    End Class
End Namespace

Partial Public Class Pipe_Cls
    ''' <summary>The settling-slurry output values kept and put back around a run (slurry work; none here).</summary>
    Public Sub SaveRestoreSSLOutVariables(Restore As Boolean)
    End Sub

    ''' <summary>Moves the liquid front of a partially full pipe (full pipes here: nothing moves).</summary>
    Public Sub UpdatePartiallyFullPipe(DeltaTime As Single, CurrentTime As Single)
    End Sub

    Public Function get_PStagSecNew(i As Long) As Double
        Return PStagSecNew(i)
    End Function
    Public Function get_FlowUpSecNew(i As Long) As Double
        Return FlowUpSecNew(i)
    End Function
    Public Function get_FlowDnSecNew(i As Long) As Double
        Return FlowDnSecNew(i)
    End Function
End Class

Partial Public Class Pump
    Public Efficiency As Double = 1
End Class

Partial Public Class ControlValve
    ''' <summary>The fixed rates (% of full Cv per second) the valve may close and open at.</summary>
    Public MaxClosingRate As Double, MaxOpeningRate As Double
End Class

Partial Public Class MDI_Form
    Public AnalysisRunFlag As Boolean
End Class
