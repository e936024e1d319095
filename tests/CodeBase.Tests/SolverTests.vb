Imports System.IO

''' <summary>The transient run from the main window, and the rules the solver rests on.</summary>
Public Class SolverTests

    <Fact>
    Public Sub TheValveClosureRunEndsWithTheJoukowskySurgeAtTheValve()
        ProgramProcess.Run(GetType(SolverTests), NameOf(ValveClosureRun))
    End Sub

    ''' <summary>
    ''' The example's valve closes from 0.5 s to 0.6 s (faster than 2L/a = 2 s): by hand the surge
    ''' at the valve is a ΔV/g = 268.94 psi over its steady 44.51 psia; friction packs the line a
    ''' little more before the wave's return.
    ''' </summary>
    Public Shared Sub ValveClosureRun()
        Using Program As New ProgramHarness
            Program.Start()
            FORMMDI.OpenProject(ProgramHarness.ExampleCopy("ReservoirPipeValve.imp"))
            FORMMDI.tb_Analysis_Run.PerformClick()
            Assert.Contains(Program.Messages, Function(m) m.StartsWith("Transient run complete"))
            Dim Out = Path.Combine(ProjectDir, ProjectName & ".out")
            Assert.True(File.Exists(Out))
            Dim Valve() As Single = Nothing
            TransOutFile.GetRangePipeWHValues(transFilePipeEnum.transFilePipePressureStag, 1, 10, 0, Valve, 0, 0, 0, 1000, "None")
            Assert.Equal(101, Valve.Length)
            Assert.InRange(Valve(0), 44.5, 44.53)
            ' Before the closure the steady state holds; within 2L/a of it the surge is a ΔV/g.
            Assert.InRange(Valve(5), 44.5, 44.53)
            Assert.InRange(Valve(6) - 44.513, 268.94 * 0.98, 268.94 * 1.02)
            ' Friction packs the line by about its steady drop until the wave comes back at 2L/a.
            Dim Surge = Valve.Skip(6).Take(20).Max - 44.513
            Assert.InRange(Surge, 268.94, 268.94 + 15)
            Assert.True(Valve(26) < 44.5)

            ' The valve made a constant-dp general component at a closed end: from the first step
            ' no flow passes it, and the line's end rises by the same ΔV/g.
            FORMMDI.OpenProject(ProgramHarness.ExampleCopy("ReservoirPipeValve.imp", Function(t) t.Replace("JctType= 20", "JctType= 12" & vbLf & "SpecialCondition= 1" & vbLf & "JGenComp.IsConstantDP= True")))
            FORMMDI.tb_Analysis_Run.PerformClick()
            Dim Flow() As Single = Nothing
            TransOutFile.GetRangePipeWHValues(transFilePipeEnum.transFilePipeMassFlow, 1, 10, 0, Flow, 0, 0, 0, 1000, "None")
            TransOutFile.GetRangePipeWHValues(transFilePipeEnum.transFilePipePressureStag, 1, 10, 0, Valve, 0, 0, 0, 1000, "None")
            Assert.True(Flow.Skip(1).All(Function(q) Math.Abs(q) < 0.001))
            Assert.InRange(Valve(1) - 44.513, 268.94 * 0.98, 268.94 * 1.02)

            ' The reservoir made a standpipe of 100 ft² filled to 100 ft of its 120: the check of the
            ' archived results reads its level, and finds it not drained.
            FORMMDI.OpenProject(ProgramHarness.ExampleCopy("ReservoirPipeValve.imp", Function(t) t.Replace("JTank.TankType= 0", "JTank.TankType= 1" & vbLf &
                "JTank.TankAreaFt2= 100" & vbLf & "JTank.TankHeightFt= 120" & vbLf & "JTank.LiquidHeightFt= 100 100")))
            FORMMDI.tb_Analysis_Run.PerformClick()
            SolverTransient_Mod.ChkTankEmptyAndPipeElev(True)
            Assert.False(JctObj(1).JTank.TankDrainedFlag)
        End Using
    End Sub

    <Fact>
    Public Sub AModelTheSolverCannotRunEndsWithItsMessage()
        ProgramProcess.Run(GetType(SolverTests), NameOf(ErrorModelRun))
    End Sub

    ''' <summary>
    ''' The reservoir made an assigned pressure that begins an infinite pipe, on a sloped pipe: the
    ''' solver refuses it before the first step, with its message, and the program goes on.
    ''' </summary>
    Public Shared Sub ErrorModelRun()
        Using Program As New ProgramHarness
            Program.Start()
            FORMMDI.OpenProject(ProgramHarness.ExampleCopy("ReservoirPipeValve.imp",
                Function(t) t.Replace("JctType= 2", "JctType= 6" & vbLf & "JPresKnown.TransientSpecialCondition= 1").
                              Replace("FrictionFactor= 0.02", "FrictionFactor= 0.02" & vbLf & "EndElevation= 10")))
            FORMMDI.tb_Analysis_Run.PerformClick()
            Dim Message = Assert.Single(Program.Messages)
            Assert.Contains("Error occurred while running Transient Solver.", Message)
            Assert.Contains("An infinite pipe junction is not valid.", Message)
            Assert.Equal(SolutionStageEnum.SolutionError, SolutionStage)
            Assert.True(FORMMDI.MainMenu.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub TablesInterpolateBetweenTheirRowsAndHoldOrExtendTheirEnds()
        ProgramProcess.Run(GetType(SolverTests), NameOf(Interpolation))
    End Sub

    Public Shared Sub Interpolation()
        ' Rows in any order; a second group of Y values.
        Dim Table As New RawDataSet With {.Rows = New List(Of Double()) From {New Double() {2, 0, 10}, New Double() {0, 100, 30}, New Double() {1, 50, 20}}}
        Dim Extrapolated As Boolean
        Assert.Equal(75, Table.GetInterpolatedValueSolverUnits(0.5), 9)
        Assert.Equal(15, Table.GetInterpolatedValueSolverUnits(1.5, 2), 9)
        Assert.Equal(0, Table.GetInterpolatedValueSolverUnits(3, 1, False, 0, Extrapolated), 9)
        Assert.True(Extrapolated)
        Assert.Equal(-50, Table.GetInterpolatedValueSolverUnits(3, 1, True), 9)
        Assert.Equal(100, Table.GetInterpolatedValueSolverUnits(-1), 9)
        Assert.Equal(0.5, Table.GetInterpolatedXValueFromY(75, 1, True), 9)
        Assert.Equal(-50, Table.GetContinuousDerivativeInterpolatedDataSolverUnits(1.5), 9)
        Assert.Equal(0, Table.FirstValidSolverXValue(1), 9)
        Assert.Equal(2, Table.LastValidSolverXValue(1), 9)
    End Sub

    <Fact>
    Public Sub AJunctionsControlParameterFollowsItsProfileOrStaysSteady()
        ProgramProcess.Run(GetType(SolverTests), NameOf(ControlParameter))
    End Sub

    Public Shared Sub ControlParameter()
        MaxJctIndex = 1
        Dim J As New JunctionCommon
        JctObj = {Nothing, J}
        J.TransientData0.Rows = New List(Of Double()) From {New Double() {0, 300}, New Double() {0.5, 300}, New Double() {0.6, 0}}
        ' No transient: the steady value.
        Assert.Equal(322.0, SolveMod.GetControlParameterValue(1, 0.55, 322.0), 9)
        ' A time profile: the table at the run's time.
        J.TransientExists = True
        Assert.Equal(150, SolveMod.GetControlParameterValue(1, 0.55, 322.0), 6)
        Assert.Equal(0, SolveMod.GetControlParameterValue(1, 5, 322.0), 9)
        ' Event profiles: steady until the event starts, then the event's table from its start,
        ' resumed part way by the offset.
        J.JctHasEvents = True
        Assert.Equal(322.0, SolveMod.GetControlParameterValue(1, 0.55, 322.0), 9)
        J.TransEventFlag = 1
        J.EventStartTime = 2
        Assert.Equal(300, SolveMod.GetControlParameterValue(1, 2.3, 322.0), 9)
        Assert.Equal(150, SolveMod.GetControlParameterValue(1, 2.3, 322.0, -1, -1, False, False, False, 1, 0.25), 6)
        J.TransEventFlag = 2
        J.TransientData1.Rows = New List(Of Double()) From {New Double() {0, 0}, New Double() {1, 200}}
        Assert.Equal(100, SolveMod.GetControlParameterValue(1, 2.5, 322.0), 6)
    End Sub

End Class
