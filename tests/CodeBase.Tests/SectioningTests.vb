''' <summary>The pipe sectioning: the search for a time step that splits every pipe into whole sections.</summary>
Public Class SectioningTests

    ''' <summary>Pipes of the given lengths (feet), all at 4000 ft/s, as the model's PipeObj.</summary>
    Private Shared Function Pipes(ParamArray Lengths() As Double) As Pipe_Cls()
        Dim Result As New List(Of Pipe_Cls) From {Nothing}
        For i = 0 To Lengths.Length - 1
            Result.Add(New Pipe_Cls With {.Number = i + 1, .LengthTotalFeet = Lengths(i), .Wavespeed = 4000, .WavespeedUnits = "feet/sec"})
        Next
        Return Result.ToArray
    End Function

    <Fact>
    Public Sub TheSearchFindsTheFewestSectionsWithinTheVarianceAndReportsEachPipe()
        ProgramProcess.Run(GetType(SectioningTests), NameOf(SearchRules))
    End Sub

    Public Shared Sub SearchRules()
        ' 1000 ft and 1500 ft: one section in the short pipe leaves 14 % variance, two give 2 and 3 sections exactly.
        ' The trials of a pass run in parallel; repeated searches must agree.
        For Trial = 1 To 20
            Dim Search As New SectionSearch(Pipes(1000, 1500), 2)
            Dim Auto = Search.AutoSearch(0.1)
            Assert.Equal(2, Search.Results.Count)
            Assert.Equal(1, Search.Results(0).SectionCount)
            Assert.InRange(Search.Results(0).MaxAbsFractionalVariance, 0.1428, 0.1429)
            Assert.InRange(Search.Results(0).TimeStepSeconds, 0.2187, 0.2188)
            Assert.Equal(2, Auto.SectionCount)
            Assert.InRange(Auto.TimeStepSeconds, 0.12499, 0.12501)
            Assert.True(Auto.MaxAbsFractionalVariance < 0.0001)
            Assert.Equal(1, Search.ResultControllingPipeTag)
        Next

        ' A fixed step of 0.1 s: 2.5 rounds to 2 sections (+25 %), 3.75 to 4 (-6.25 %).
        Dim Fixed As New SectionSearch(Pipes(1000, 1500), 2)
        Dim Result = Fixed.FixedTimeStepResult(0.1, 0.1)
        Assert.Equal(2, Result.SectionCount)
        Assert.InRange(Result.MaxAbsFractionalVariance, 0.2499, 0.2501)
        Assert.Equal(1, Result.MaxAbsFractionalVariancePipeTag)
        Dim Details = Fixed.CalculateDetails(0.1)
        Assert.Equal({1, 2}, Details.Select(Function(d) d.Tag))
        Assert.Equal({2, 4}, Details.Select(Function(d) d.IntegerSectionCount))
        Assert.Equal({5000.0!, 3750.0!}, Details.Select(Function(d) CSng(Math.Round(d.ModifiedWavespeedFeetPerSecond))))
        Assert.InRange(Details(1).Variance, -0.0626, -0.0624)

        ' A fixed count of 10 in a single 1000 ft pipe: 0.025 s.
        Dim Single10 = New SectionSearch(Pipes(1000), 1).SingleSectionResult(10, 0.1)
        Assert.InRange(Single10.TimeStepSeconds, 0.02499, 0.02501)

        ' A pipe left out of sectioning is still listed but neither controls nor counts.
        Dim Both = Pipes(1000, 1500)
        Both(1).IncludeInSectioning = False
        Dim Excluded As New SectionSearch(Both, 2)
        Assert.Equal(2, Excluded.ResultControllingPipeTag)
        Assert.Equal(2, Excluded.FixedTimeStepResult(0.1, 0.1).MaxAbsFractionalVariancePipeTag)
        Assert.True(Excluded.CalculateDetails(0.1)(0).VarianceWasIgnored)

        ' A pipe without a wavespeed, or a network of connectors only, cannot be sectioned.
        Dim Undefined = Pipes(1000, 1500)
        Undefined(2).Wavespeed = 0
        Assert.False(New SectionSearch(Undefined, 2).ReadyToSection)
        Dim Connectors = Pipes(0)
        Connectors(1).isJctConnector = True
        Assert.False(New SectionSearch(Connectors, 1).ReadyToSection)
    End Sub

End Class
