Imports System.IO

''' <summary>The transient run from the main window, and the rules the solver rests on.</summary>
Public Class SolverTests

    <Fact>
    Public Sub TheValveClosureRunEndsWithTheJoukowskySurgeAtTheValve()
        ProgramProcess.Run(GetType(SolverTests), NameOf(ValveClosureRun))
    End Sub

    ''' <summary>A copy of an example in a folder of its own (the output file goes beside it), changed by Edit.</summary>
    Private Shared Function ExampleCopy(Name As String, Optional Edit As Func(Of String, String) = Nothing) As String
        Dim Folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Folder)
        Dim Text = File.ReadAllText(Path.Combine(ProgramHarness.Examples, Name))
        Dim Copy = Path.Combine(Folder, Name)
        File.WriteAllText(Copy, If(Edit Is Nothing, Text, Edit(Text)))
        Return Copy
    End Function

    ''' <summary>
    ''' The example's valve closes from 0.5 s to 0.6 s (faster than 2L/a = 2 s): by hand the surge
    ''' at the valve is a ΔV/g = 268.94 psi over its steady 44.51 psia; friction packs the line a
    ''' little more before the wave's return.
    ''' </summary>
    Public Shared Sub ValveClosureRun()
        Using Program As New ProgramHarness
            Program.Start()
            FORMMDI.OpenProject(ExampleCopy("ReservoirPipeValve.imp"))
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
            Dim Surge = Valve.Skip(6).Take(20).Max - 44.513
            Assert.InRange(Surge, 268.94, 268.94 + 13.45)
            Assert.InRange(Valve(7) - 44.513, 268.94 * 0.98, 268.94 * 1.02)
        End Using
    End Sub

End Class
