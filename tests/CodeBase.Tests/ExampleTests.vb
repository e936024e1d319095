Imports System.IO

''' <summary>The examples, each opened and run from the main window as a user would, against its hand check (examples/README.md).</summary>
Public Class ExampleTests

    <Fact>
    Public Sub EachExampleRunsToItsEndAndMatchesItsHandCheck()
        ProgramProcess.Run(GetType(ExampleTests), NameOf(ExamplesRun))
    End Sub

    ''' <summary>Opens a copy of the example (in a folder of its own) and runs it: its end message is the run's last.</summary>
    Private Shared Sub Run(Program As ProgramHarness, Name As String, Optional Edit As Func(Of String, String) = Nothing)
        FORMMDI.OpenProject(ProgramHarness.ExampleCopy(Name, Edit))
        FORMMDI.tb_Analysis_Run.PerformClick()
        Assert.StartsWith("Transient run complete", Program.Messages.Last)
    End Sub

    ''' <summary>A pipe station's stagnation pressure (psia) or flow (lbm/s) at each output step.</summary>
    Private Shared Function Pipe(Value As transFilePipeEnum, Number As Integer, Station As Integer) As Single()
        Dim Data() As Single = Nothing
        TransOutFile.GetRangePipeWHValues(Value, Number, Station, 0, Data, 0, 0, 0, 1000000, "None")
        Return Data
    End Function

    ''' <summary>A junction's value at each output step.</summary>
    Private Shared Function Jct(Value As transJctOutEnum, Number As Integer) As Single()
        Dim Data() As Single = Nothing
        TransientOutputFile.GetRangeJunctionWHValues(Value, Number, 0, Data, 0, 0, 0, 1000000, "None")
        Return Data
    End Function

    Private Shared Function Messages(Jct As Integer) As String
        Return String.Join("|", JctObj(Jct).TransientMessages.Select(Function(m) m.Item1))
    End Function

    Public Shared Sub ExamplesRun()
        Using Program As New ProgramHarness
            Program.Start()
            Const PStag = transFilePipeEnum.transFilePipePressureStag

            ' Pump trip (0.025 s steps): the discharge line falls by a ΔV/g = 107.6 psi from 146.59 psia
            ' as the check valve closes; the wave back from the reservoir at 2L/a lifts it to about
            ' the reservoir's 144.49 psia plus the same 107.6 psi.
            Run(Program, "PumpTripCheckValve.imp")
            Dim Discharge = Pipe(PStag, 3, 0)
            Assert.InRange(Discharge.Min, 146.59F - 107.6F * 1.03F, 146.59F - 107.6F * 0.97F)
            Assert.InRange(Discharge.Skip(120).Max, 144.49F + 107.6F * 0.95F, 144.49F + 107.6F * 1.05F)
            Assert.Contains("closed", Messages(4))
            ' The end-of-run check finds the valve type's data are for a 4 inch valve, not a 12 inch one.
            Assert.Contains(MessageManager.Messages, Function(m) m.Text.StartsWith("Check valve J4: the reference size of its type does not match: Swing DN 100 (T)"))

            ' Surge tank: the level rises from 92.2 ft to the reservoir's 100 ft plus 17.2 ft.
            Run(Program, "SurgeTank.imp")
            Assert.InRange(Jct(transJctOutEnum.eTransSurgeTankLevel, 2).Max, 116.2F, 118.2F)
            ' The end-of-run check reports a tank 110 ft high overflowing.
            Run(Program, "SurgeTank.imp", Function(t) t.Replace("TankHeight= 150", "TankHeight= 110"))
            Assert.Contains(MessageManager.Messages, Function(m) m.Text.StartsWith("Surge tank J2 overflowed at"))
            ' Closed over its water by a dipping tube, the tank squeezes its gas as p V^1.2 = constant,
            ' and the junction stands at the gas pressure plus the water's head at every step.
            Run(Program, "SurgeTank.imp", Function(t) t.Replace("TankHeightUnits= feet", "TankHeightUnits= feet" & vbLf & "JSurgeTank.DippingTubeUsed= True" & vbLf &
                "JSurgeTank.DippingTubeBottomFt= 50" & vbLf & "JSurgeTank.PressureGas= 14.696" & vbLf & "JSurgeTank.Polytropic= 1.2"))
            Dim Level = Jct(transJctOutEnum.eTransSurgeTankLevel, 2), Pressure = Jct(transJctOutEnum.transJctPressure, 2)
            For i = 0 To Level.Length - 1
                Dim GasPressure = 14.696 * ((150 - Level(0)) / (150 - Level(i))) ^ 1.2
                Assert.InRange(Pressure(i) - GasPressure - 62.3 * Level(i) / 144, -0.001, 0.001)
            Next

            ' Relief valve: it opens at 100 psid and holds the branch at about 164.4 psia (313 psia
            ' without it), passing about 135.9 lbm/s.
            Run(Program, "ReliefValve.imp")
            Assert.InRange(Jct(transJctOutEnum.transJctPressure, 2)(40), 164.4F - 3, 164.4F + 3)
            Assert.InRange(Pipe(transFilePipeEnum.transFilePipeMassFlow, 3, 1)(40), 135.9F * 0.97F, 135.9F * 1.03F)
            Assert.Contains("opened", Messages(4))

            ' Gas accumulator: the gas's compression and the line's own give a peak of about 181 psia.
            Run(Program, "GasAccumulator.imp")
            Assert.InRange(Jct(transJctOutEnum.transJctPressure, 2).Max, 181 * 0.96F, 181 * 1.02F)

            ' Air valve: it holds the high point at the atmosphere and admits about 13.5 ft³ of air.
            Run(Program, "AirValve.imp")
            Assert.InRange(Jct(transJctOutEnum.transJctOutAirValveGasVolumeTotal, 2).Max, 13.5F * 0.95F, 13.5F * 1.05F)
            Assert.InRange(Jct(transJctOutEnum.transJctPressure, 2).Min, 14.5F, 14.7F)
            Assert.Contains("opened", Messages(2))

            ' Filling: the water enters the empty line at about 5.31 ft/s at 20 s, pushing the air out
            ' of the air valve; when it gets there it stops at once: 14.7 + ρ a V / g = 300 psia.
            Run(Program, "PipeFilling.imp")
            Dim Id, Segments As Integer, Gas As List(Of Single) = Nothing
            TransOutFile.GetGasBubbleInfoForTimeStep(200, 1, Id, Segments, Gas)
            Assert.InRange(Gas(2), 5.31F * 0.98F, 5.31F * 1.02F)
            Assert.InRange(Jct(transJctOutEnum.transJctPressure, 3).First(Function(p) p > 100), 300 * 0.97F, 300 * 1.03F)

            ' Draining: the air valve lets air in at about the atmosphere; the full pipe drains at
            ' 3.91 ft/s, and at 3.50 ft/s once its first section holds air.
            Run(Program, "PipeDraining.imp")
            Assert.InRange(Jct(transJctOutEnum.transJctPressure, 1).Skip(20).Min, 14.6F, 14.7F)
            TransOutFile.GetGasBubbleInfoForTimeStep(50, 1, Id, Segments, Gas)
            Assert.InRange(Gas(4), 3.91F * 0.98F, 3.91F * 1.02F)
            TransOutFile.GetGasBubbleInfoForTimeStep(170, 1, Id, Segments, Gas)
            Assert.InRange(Gas(4), 3.5F * 0.98F, 3.5F * 1.02F)
            ' Its start settles within two blocks, the most it is allowed, and the run goes on.
            Run(Program, "PipeDraining.imp", Function(t) t.Replace("FillingATRMaxNumberBlocks= 10", "FillingATRMaxNumberBlocks= 2"))

            ' Vapour cavitation: the valve's pressure falls to the vapour pressure when the wave
            ' comes back at 0.6 s + 2L/a = 2.6 s, and never below it.
            For Each Model In {"CavitationDVCM.imp", "CavitationDGCM.imp"}
                Run(Program, Model)
                Dim Valve = Pipe(PStag, 1, 10)
                Assert.InRange(Valve(26), 0.363F, 0.37F)
                Assert.True(Valve.Min >= 0.363F - 0.0001F, Model)
                Assert.InRange(Valve(6) - 44.513F, 268.94F * 0.98F, 268.94F * 1.02F)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ARunWithThreadsGivesTheSingleThreadResult()
        ProgramProcess.Run(GetType(ExampleTests), NameOf(ThreadsRun))
    End Sub

    ''' <summary>The valve closure in 1250 sections, run with threads and without: the same output, step for step.</summary>
    Public Shared Sub ThreadsRun()
        Using Program As New ProgramHarness
            Program.Start()
            Dim Outputs As New List(Of String())
            For Each Threads In {True, False}
                Run(Program, "ValveClosureThreads.imp", Function(t) t.Replace("UseThreads= True", "UseThreads= " & Threads))
                Assert.Equal(Threads, SolverTransient_Mod.UseThreads)
                Outputs.Add(File.ReadAllLines(TransOutFile.FileName).Where(Function(l) l.StartsWith("STEP")).ToArray)
            Next
            Assert.Equal(76, Outputs(0).Length)
            Assert.Equal(Outputs(0), Outputs(1))
        End Using
    End Sub

End Class
