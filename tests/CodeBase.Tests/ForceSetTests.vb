''' <summary>
''' The force sets: a named run of pipes whose force (the pressure imbalance at its ends, the
''' momentum and the friction) the solver computes at each step, the output file keeps and the
''' pulsation results transform.
''' </summary>
Public Class ForceSetTests

    <Fact>
    Public Sub AForceSetOverTheValveClosurePipeSeesTheSurgesPressureImbalance()
        Dim FileName = ProgramHarness.ExampleCopy("ReservoirPipeValve.imp", Function(Text) Text & vbLf & "[FORCE SET 1]" & vbLf & "ID= 7" & vbLf & "ForceSetName= Supply line" & vbLf & "Pipes= 1" & vbLf)
        ProgramProcess.Run(GetType(ForceSetTests), NameOf(ValveClosureForce), """" & FileName & """")
    End Sub

    ''' <summary>
    ''' The valve-closure example (1 ft pipe, 4000 ft at 4000 ft/s, 5 ft/s shut off from 0.5 to 0.6 s,
    ''' 13.447 psi of friction) with a force set over its pipe.
    ''' </summary>
    Public Shared Sub ValveClosureForce()
        Using Program As New ProgramHarness
            Program.Start()
            FORMMDI.tb_Analysis_Run.PerformClick()
            Assert.StartsWith("Transient run complete", Assert.Single(Program.Messages))

            Dim Pressure() As Single = Nothing, Total() As Single = Nothing, First As Integer = -1
            TransOutFile.GetRangeForceValues(First, False, False, 7, Pressure, 0, 10, False, Nothing)
            TransOutFile.GetRangeForceValues(First, True, True, 7, Total, 0, 10, False, Nothing)
            Assert.Equal(0, First)
            Assert.Equal(102, Pressure.Length)
            ' A = 113.1 in². Steady: the valve end is 13.447 psi below the reservoir end, and the
            ' friction on the wall balances it (no momentum change along one pipe).
            Const A = Math.PI / 4 * 144
            Assert.Equal(-13.447 * A, Pressure(1), 0)
            Assert.Equal(0, Total(1), 0)
            ' While the wave runs up and back (0.6 to 2.6 s) the valve end carries the surge,
            ' ρaΔV/g = 268.94 psi, and the line packs by up to the friction drop on top.
            For Each Time In {1.0, 2.0}
                Dim Rise = Pressure(CInt(Time * 10) + 1) - Pressure(1)
                Assert.InRange(Rise, 268.94 * A, (268.94 + 13.447) * A)
                ' The output file's stations give the same imbalance: (p10 - p0)·A.
                Dim P0 = TransOutFile.GetSinglePipeTransWHValue(transFilePipeEnum.transFilePipePressureStatic, 1, 0, -1, CInt(Time * 10), "psia")
                Dim P10 = TransOutFile.GetSinglePipeTransWHValue(transFilePipeEnum.transFilePipePressureStatic, 1, 10, -1, CInt(Time * 10), "psia")
                Assert.Equal((P10 - P0) * A, Pressure(CInt(Time * 10) + 1), 0)
            Next
            Assert.True(File.ReadLines(TransOutFile.FileName).Any(Function(L) L.StartsWith("FORCESET" & vbTab & "7" & vbTab & "Supply line")))

            ' Its spectrum over the run's 100 steps (0.1 Hz apart): bin 0 is 4/N times the sum.
            Dim Spectrum = PFA_Mod.GetForceVsFrequencyData(New List(Of Integer) From {7}, "lbf", False, False)
            Assert.Equal(100, Spectrum.Count)
            Assert.Equal("Supply line", Spectrum(0)("ForceSetName"))
            Assert.Equal(0.1, CDbl(Spectrum(1)("Argument")), 9)
            Assert.Equal(4 / 100 * Math.Abs(Pressure.Skip(1).Take(100).Sum(Function(F) CDbl(F))), CDbl(Spectrum(0)("Value")), 0)
            ' The wave's period is 4L/a = 4 s: the largest swing below 1 Hz is at 0.2 or 0.3 Hz.
            Dim Peak = Enumerable.Range(1, 9).OrderByDescending(Function(j) CDbl(Spectrum(j)("Value"))).First
            Assert.InRange(Peak, 2, 3)
            Dim InNewtons = PFA_Mod.GetForceVsFrequencyData(New List(Of Integer) From {7}, "N", False, False)
            Assert.Equal(4.4482216, CDbl(InNewtons(Peak)("Value")) / CDbl(Spectrum(Peak)("Value")), 5)
        End Using
    End Sub

    <Fact>
    Public Sub APathRunsThroughAPipeDrawnAgainstItAndBalancesInASteadyFlow()
        ProgramProcess.Run(GetType(ForceSetTests), NameOf(PathDirections))
    End Sub

    ''' <summary>
    ''' Two 6 in pipes meeting at junction 2, the second drawn from junction 3 to 2, so the path 1-2-3
    ''' runs against it; 10 lbm/s along the path, 5 psi of friction in each (R·Q² = 0.05 x 100).
    ''' </summary>
    Public Shared Sub PathDirections()
        MaxPipeIndex = 2
        PipeObj = {Nothing,
            New Pipe_Cls With {.Number = 1, .UpstreamJctIndex = 1, .DownstreamJctIndex = 2, .NSections = 1, .IDFeet = {0.5, 0.5}, .rho = 62.3,
                .PStagSecNew = {100.0, 95}, .FlowUpSecNew = {10.0, 10}, .FlowDnSecNew = {10.0, 10}, .RSec = {0, 0.05}},
            New Pipe_Cls With {.Number = 2, .UpstreamJctIndex = 3, .DownstreamJctIndex = 2, .NSections = 1, .IDFeet = {0.5, 0.5}, .rho = 62.3,
                .PStagSecNew = {90.0, 95}, .FlowUpSecNew = {-10.0, -10}, .FlowDnSecNew = {-10.0, -10}, .RSec = {0, 0.05}}}
        Dim Path As New ForceSet With {.ID = 1, .Pipes = {1, 2}}
        Path.SetFlowPath()
        ' Over 28.274 in²: the path's end (pipe 2's station 0) is 10 psi below its start; the
        ' friction on both walls pushes along the path by as much; the momentum in is the momentum out.
        Path.CalcForce(0)
        Assert.Equal(-10 * 28.274, Path.PressureForce, 1)
        Assert.Equal(10 * 28.274, Path.FrictionForce, 1)
        Assert.Equal(0, Path.MomentumForce, 9)
        ' A surge of 20 psi at the end unbalances it by 20 psi over the area.
        PipeObj(2).PStagSecNew(0) = 110
        Path.CalcForce(0.1)
        Assert.Equal(20 * 28.274, Path.PressureForce + Path.FrictionForce + Path.MomentumForce, 1)
        Path.FinalizeForces()
        Assert.Equal(20 * 28.274, Path.MaxForce, 1)
        Assert.Equal({0.1, 0}, {Path.TimeOfMax, Path.TimeOfMin})
        Assert.Equal(0, Path.MinForce, 6)
    End Sub

End Class
