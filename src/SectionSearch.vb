' Chooses a transient time step and per-pipe section counts so that each pipe's length, covered in
' its rounded section count of time steps, reproduces its wave speed within an allowed fractional
' variance. The constructor copies length, wave speed, tag and flags from the 1-based pipe array
' into parallel 0-based arrays. It also computes each pipe's wave time and takes the shortest
' counted one as the controlling pipe. The searches fix the controlling pipe at a whole number of
' sections, scan time steps that give it that count, and score each step by the worst variance
' over counted pipes. ExecuteSectionSearchAndApplyToPipes runs the chosen mode, writes the step
' into the sectioning and transient settings, and sets NSections on every pipe.
Imports CodeBase.ComponentData

Friend Class SectionSearch
    Private ReadOnly _searchLimit As Integer = 1000 'this is a totally arbitrary number, to limit search time in bad cases.
    ''' <summary>
    ''' Parallel arrays with one slot per pipe: slot k holds data for pipes(k + 1), and _pipeIndex
    ''' keeps that 1-based position so results can be written back.
    ''' </summary>
    Private ReadOnly _pipeTag() As Integer
    Private ReadOnly _pipeLengthFeet() As Single
    Private ReadOnly _pipeWavespeedFeetPerSecond() As Single
    ''' <summary>
    ''' Holds Not IncludeInSectioning: such pipes still get sections, but they never set the
    ''' controlling pipe or affect the variance score.
    ''' </summary>
    Private ReadOnly _pipeIgnoreVariance() As Boolean
    ''' <summary>
    ''' True for junction connectors, whose length, wave speed and wave time stay 0; every minimum
    ''' and variance calculation skips them, and ApplySectioningToPipes gives them one section.
    ''' </summary>
    Private ReadOnly _pipeIsZeroLengthConnector() As Boolean
    Private ReadOnly _pipeIndex() As Integer
    ''' <summary>
    ''' Length over wave speed in seconds, filled by CalcMinWaveTimeSeconds; the searches and
    ''' ApplySectioningToPipes read it, so it must be filled before them.
    ''' </summary>
    Private ReadOnly _pipeWaveTime() As Single
    ''' <summary>
    ''' Time steps per scan pass; because of the Parallel.For bound, each pass evaluates one fewer
    ''' than this.
    ''' </summary>
    Private ReadOnly _numberOfTimestepTrialsPerCycle As Integer = 500
    ''' <summary>
    ''' Shortest wave time of a counted pipe; the controlling pipe's section count is searched
    ''' against it.
    ''' </summary>
    Private ReadOnly _minimumWaveTimeSeconds As Single
    ''' <summary>
    ''' Cleared by AutoSearch and set by HaltSearch; the search loop checks it once per section
    ''' count.
    ''' </summary>
    Dim _halt As Boolean
    Public ReadOnly Property ReadyToSection As Boolean
    ''' <summary>
    ''' Only CalcMinWaveTimeSeconds writes this, so in every search mode it names the pipe with the
    ''' shortest counted wave time.
    ''' </summary>
    Public Property ResultControllingPipeTag As Integer
    ''' <summary>
    ''' AutoSearch fills this with one result per section count tried, in increasing count order.
    ''' </summary>
    Public Property Results As New List(Of SectionSearchResult)

    ''' <summary>
    ''' Reads pipes(1) through pipes(maxPipeIndex); element 0 is never used. ReadyToSection ends
    ''' True only if every pipe is defined, there is at least one pipe and at least one pipe is not
    ''' a connector.
    ''' </summary>
    Public Sub New(pipes() As Pipe_Cls, maxPipeIndex As Integer, Optional preventReady As Boolean = False)
        _pipeTag = New Integer(maxPipeIndex - 1) {}
        _pipeLengthFeet = New Single(maxPipeIndex - 1) {}
        _pipeWavespeedFeetPerSecond = New Single(maxPipeIndex - 1) {}
        _pipeIgnoreVariance = New Boolean(maxPipeIndex - 1) {}
        _pipeWaveTime = New Single(maxPipeIndex - 1) {}
        _pipeIsZeroLengthConnector = New Boolean(maxPipeIndex - 1) {}
        _pipeIndex = New Integer(maxPipeIndex - 1) {}

        ' Returning here leaves ReadyToSection False, so each public search returns Nothing and
        ' ExecuteSectionSearchAndApplyToPipes returns False without touching the pipes.
        If preventReady Then
            _ReadyToSection = False
            Return
        Else
            _ReadyToSection = True
        End If

        'check that each pipe has been initialized.
        'if a pipe is not initialized, then skip searching.
        For i = 1 To maxPipeIndex
            With pipes(i)
                If Not .IsPipeDefined(True, False) Then
                    _ReadyToSection = False
                    Return
                End If
            End With
        Next

        ' Zero when maxPipeIndex is 0; the definition loop above then runs no iterations, so this
        ' test catches an empty model.
        If _pipeTag.Length = 0 Then
            ReadyToSection = False
            Return
        End If

        ' The all-connectors test below reads the flags this fills, so it must run first.
        InitializePipeData(pipes, maxPipeIndex)

        'if there are no elements to section, then skip searching.
        If _pipeIsZeroLengthConnector.Length = _pipeIsZeroLengthConnector.Where(Function(x) x).Count Then
            ReadyToSection = False
            Return
        End If

        ' Reached only when some pipe is not a connector, which also keeps the Min in
        ' FixedTimeStepResult from meeting an empty list.
        _minimumWaveTimeSeconds = CalcMinWaveTimeSeconds()
    End Sub
    ''' <summary>
    ''' Wave speed is multiplied by the pipe's unit factor to get feet per second, so wave times
    ''' come out in seconds.
    ''' </summary>
    Private Sub InitializePipeData(pipes As Pipe_Cls(), maxPipeIndex As Integer)
        For i = 1 To maxPipeIndex

            _pipeTag(i - 1) = pipes(i).Number
            _pipeIgnoreVariance(i - 1) = Not pipes(i).IncludeInSectioning
            _pipeIndex(i - 1) = i

            If pipes(i).isJctConnector Then
                _pipeIsZeroLengthConnector(i - 1) = True
            Else
                _pipeIsZeroLengthConnector(i - 1) = False
                _pipeLengthFeet(i - 1) = pipes(i).LengthTotalFeet
                _pipeWavespeedFeetPerSecond(i - 1) = pipes(i).Wavespeed * Convert_to_FPS(pipes(i).WavespeedUnits)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Fills _pipeWaveTime for every non-connector, ignored pipes included, but takes the minimum
    ''' over counted pipes only. Example: 1000 ft at 4000 ft/s gives 0.25 s and 600 ft at 4000 ft/s
    ''' gives 0.15 s, so the second pipe controls. If every non-connector is ignored, the result
    ''' stays positive infinity and the tag is left unchanged.
    ''' </summary>
    Private Function CalcMinWaveTimeSeconds() As Single
        'Find the Min Wave Time
        Dim minControllingWaveTimeSeconds As Single = Single.PositiveInfinity 'this variable stores the minimum result wavetime on a J-loop minimum search.

        For j = 0 To _pipeTag.Length - 1
            If _pipeIsZeroLengthConnector(j) Then Continue For
            _pipeWaveTime(j) = _pipeLengthFeet(j) / _pipeWavespeedFeetPerSecond(j)

            ' Strict less-than keeps the first of several equal wave times.
            If _pipeWaveTime(j) < minControllingWaveTimeSeconds AndAlso _pipeIgnoreVariance(j) = False Then
                minControllingWaveTimeSeconds = _pipeWaveTime(j)

                ResultControllingPipeTag = _pipeTag(j)
            End If
        Next
        Return minControllingWaveTimeSeconds
    End Function
    ''' <summary>
    ''' Returns False, changing nothing, when the provider is not ready. Otherwise
    ''' maxAbsFractionalVariance receives the worst counted-pipe variance at the chosen step.
    ''' </summary>
    Public Shared Function ExecuteSectionSearchAndApplyToPipes(ByRef sectioningProps As SectioningProperties, ByRef transControl As TransientControlStyle, pipes() As Pipe_Cls, maxPipeIndex As Integer, ByRef maxAbsFractionalVariance As Single) As Boolean
        ' preventReady is True for any analysis type other than the one named here, so only that
        ' type is sectioned.
        Dim searchProvider As New SectionSearch(pipes, maxPipeIndex, (GlobalDeclarations.FORMMDI.AnalysisType <> GlobalDeclarations.analysisTypeEnum.analysisTypeTransientWH))
        If searchProvider.ReadyToSection = False Then Return False

        Dim result As SectionSearchResult
        Dim allowedAbsFractionalVariance As Single
        ' The standard allowance is 0.1; a user value is a percent, so 5 becomes 0.05.
        allowedAbsFractionalVariance = If(sectioningProps.UseStandardVariance = True, 0.1, sectioningProps.UserVariancePercent / 100)

        Select Case sectioningProps.SearchMode
            Case SectioningProperties.SearchModes.Automatic
                result = searchProvider.AutoSearch(allowedAbsFractionalVariance)
                sectioningProps.TimeStep = result.TimeStepSeconds
                maxAbsFractionalVariance = result.MaxAbsFractionalVariance

            Case SectioningProperties.SearchModes.FixedSectionCount
                ' Searches only the given controlling-pipe section count and keeps its best step
                ' even if that step exceeds the allowance.
                result = searchProvider.SingleSectionResult(sectioningProps.FixedSectionCount, allowedAbsFractionalVariance)
                sectioningProps.TimeStep = result.TimeStepSeconds
                maxAbsFractionalVariance = result.MaxAbsFractionalVariance

            Case SectioningProperties.SearchModes.FixedTimeStep
                ' No search in this mode: the user's time step is scored and used as given.
                maxAbsFractionalVariance = searchProvider.CalcModelVarianceForTimestep(sectioningProps.FixedTimeStepSeconds).MaxAbsFractionalVariance
                sectioningProps.TimeStep = sectioningProps.FixedTimeStepSeconds
            Case Else
                Throw New NotImplementedException
        End Select

        ' Number of steps over the run: for example, a 10 s run at 0.02 s gives 500 steps.
        transControl.TotalTimeSteps = CommonNumbers.NearLong((transControl.StopTimeSeconds - transControl.StartTimeSeconds) / sectioningProps.TimeStep, False)
        transControl.TimeStepSeconds = sectioningProps.TimeStep
        ' TimeStepSeconds stays in seconds, while TimeStep holds the same step in the unit chosen
        ' by TimeStepUnits.
        transControl.TimeStep = sectioningProps.TimeStep * Units_Mod.Convert_From_seconds(transControl.TimeStepUnits)

        ' Section counts must be set before SetupTransOutSections runs on each pipe below.
        searchProvider.ApplySectioningToPipes(sectioningProps.TimeStep, pipes)

        For i = 1 To maxPipeIndex
            pipes(i).SetupTransOutSections()
        Next

        sectioningProps.ControllingPipeIndex = PipeIndexFromTag(searchProvider.ResultControllingPipeTag)

        Return True
    End Function

    ''' <summary>
    ''' Uses the same rounding as the variance scoring. Assigning a Single to an Integer rounds to
    ''' nearest with ties to even: a 1.3 s wave time at 0.1 s gives 13 sections, and 0.04 s gives 0,
    ''' which is raised to 1. Ignored pipes are sectioned too, and connectors always get 1.
    ''' </summary>
    Private Sub ApplySectioningToPipes(timeStepSeconds As Single, pipes() As Pipe_Cls)
        Dim tempSections As Integer
        For i = 0 To _pipeTag.Length - 1
            If _pipeIsZeroLengthConnector(i) Then
                tempSections = 1
            Else
                tempSections = _pipeWaveTime(i) / timeStepSeconds
                If tempSections <= 0 Then tempSections = 1
            End If
            ' _pipeIndex turns the 0-based slot back into the 1-based pipe position.
            pipes(_pipeIndex(i)).NSections = tempSections
        Next
    End Sub

    ''' <summary>
    ''' Scores one given time step without searching. The result's section count is the smallest
    ''' rounded count over all non-connector pipes, ignored ones included, taken from
    ''' CalculateDetails.
    ''' </summary>
    Public Function FixedTimeStepResult(timeStepSeconds As Single, maxAllowedAbsFractionalVariance As Single) As SectionSearchResult
        If Not ReadyToSection Then Return Nothing

        Dim varianceInfo = CalcModelVarianceForTimestep(timeStepSeconds)
        Dim details As List(Of DetailResult) = CalculateDetails(timeStepSeconds)


        Return New SectionSearchResult(timeStepSeconds, varianceInfo.MaxAbsFractionalVariance, varianceInfo.AvgAbsFractionalVariance, details.Min(Function(x) x.IntegerSectionCount), varianceInfo.MaxAbsFractionalVariancePipeTag, maxAllowedAbsFractionalVariance)


    End Function

    Public Function SingleSectionResult(sectionCount As Integer, maxAllowedAbsFractionalVariance As Single) As SectionSearchResult
        If Not ReadyToSection Then Return Nothing

        Return SearchForLowestModelVarianceForSectionCount(maxAllowedAbsFractionalVariance,
                                                           sectionCount,
                                                           _minimumWaveTimeSeconds,
                                                           _numberOfTimestepTrialsPerCycle)
    End Function

    ''' <summary>
    ''' Tries controlling-pipe section counts 1, 2, 3 and so on, keeping each best result in
    ''' Results. It stops at the first count whose worst variance is strictly below the allowance,
    ''' at _searchLimit, or when halted. The last result tried is returned, so it may not meet the
    ''' allowance. Example: with an allowance of 0.1 and best variances of 0.3, 0.15 and 0.08 for
    ''' counts 1 to 3, the search stops at 3.
    ''' </summary>
    Public Function AutoSearch(maxAllowedAbsFractionalVariance As Single) As SectionSearchResult
        If Not ReadyToSection Then Return Nothing

        Results.Clear()
        ' Clearing the flag here means a HaltSearch call made before the search starts has no
        ' effect.
        _halt = False
        Dim controlSectionCount As Integer = 1
        Dim found = False
        While controlSectionCount <= _searchLimit AndAlso Not _halt AndAlso Not found
            Dim result As SectionSearchResult = SearchForLowestModelVarianceForSectionCount(maxAllowedAbsFractionalVariance,
                                                                                            controlSectionCount,
                                                                                            _minimumWaveTimeSeconds,
                                                                                            _numberOfTimestepTrialsPerCycle)
            Results.Add(result)

            ' A variance exactly equal to the allowance does not end the search.
            If result.MaxAbsFractionalVariance < maxAllowedAbsFractionalVariance Then found = True

            controlSectionCount += 1
        End While

        ' The loop always runs at least once, because count 1 is within the limit and the flag was
        ' just cleared, so Results is never empty here.
        Return Results(Results.Count - 1)
    End Function
    ''' <summary>
    ''' The loop sees the flag only before starting a new count, so the count in progress finishes
    ''' first.
    ''' </summary>
    Public Sub HaltSearch()
        _halt = True
    End Sub

    ''' <summary>
    ''' Gives a per-pipe breakdown for every non-connector pipe, with ignored pipes included and
    ''' marked. Variance keeps its sign: it is positive when the rounded section count is below the
    ''' exact one, because the modelled wave speed is then faster than the real one.
    ''' </summary>
    Public Function CalculateDetails(timeStepSeconds As Single) As List(Of DetailResult)
        If Not ReadyToSection Then Return Nothing

        Dim detail As DetailResult
        Dim results As New List(Of DetailResult)
        For i As Integer = 0 To _pipeTag.Length - 1
            Dim sectionsExact As Single
            Dim sectionsInteger As Integer

            Dim varianceBasedWavespeed As Single

            Dim fractionalVariance As Single

            If _pipeIsZeroLengthConnector(i) Then
                Continue For
            End If

            sectionsExact = _pipeWaveTime(i) / timeStepSeconds

            sectionsInteger = sectionsExact
            If sectionsInteger <= 0 Then sectionsInteger = 1

            ' The wave speed the model implies when the pipe's length is covered in
            ' sectionsInteger steps of timeStepSeconds.
            varianceBasedWavespeed = _pipeLengthFeet(i) / (sectionsInteger * timeStepSeconds)
            fractionalVariance = varianceBasedWavespeed / _pipeWavespeedFeetPerSecond(i) - 1

            detail = New DetailResult(_pipeLengthFeet(i),
                                      _pipeWavespeedFeetPerSecond(i),
                                      sectionsExact,
                                      sectionsInteger,
                                      fractionalVariance,
                                      varianceBasedWavespeed,
                                      _pipeTag(i),
                                      _pipeIgnoreVariance(i))
            results.Add(detail)
        Next

        Return results
    End Function

    ''' <summary>
    ''' The strict range holds every time step at which the controlling wave time rounds to
    ''' controlSectionCount. Example: a 1.0 s control wave time with count 4 gives 1/4.5 = 0.222 s
    ''' to 1/3.5 = 0.286 s, and 0.25 s in that range gives exactly 4 sections. A coarse scan finds
    ''' the best step in the range, then a second scan with the same trial count covers one coarse
    ''' spacing either side of it.
    ''' </summary>
    Private Function SearchForLowestModelVarianceForSectionCount(maxAllowedAbsFractionalVariance As Single,
                                                                   controlSectionCount As Integer,
                                                                   controlWaveTime As Single,
                                                                   trials As Integer) As SectionSearchResult

        Dim strictLowTimeStep As Single = controlWaveTime / (controlSectionCount + 0.5)
        Dim strictHighTimeStep As Single = controlWaveTime / (controlSectionCount - 0.5)
        Dim loosePossibleHighTimeStep As Single = controlWaveTime / maxAllowedAbsFractionalVariance

        ' The cap binds only when the allowance exceeds the count minus 0.5. With count 1 and a
        ' 0.1 allowance on a 1 s wave time, the strict end of 2 s stays below the 10 s cap.
        If strictHighTimeStep > loosePossibleHighTimeStep Then strictHighTimeStep = loosePossibleHighTimeStep

        Dim intermediateResult = SearchForLowestModelVarianceInTimeStepRange(strictLowTimeStep, strictHighTimeStep, controlSectionCount, trials, maxAllowedAbsFractionalVariance)

        Dim coarseTimeStepSpacing As Single = (strictHighTimeStep - strictLowTimeStep) / (trials - 1)
        ' When the coarse best lies at an edge, the fine range reaches slightly outside the strict
        ' range.
        Dim subrangeLowerTimeStep As Single = intermediateResult.TimeStepSeconds - coarseTimeStepSpacing
        Dim subrangeUpperTimeStep As Single = intermediateResult.TimeStepSeconds + coarseTimeStepSpacing


        Return SearchForLowestModelVarianceInTimeStepRange(subrangeLowerTimeStep, subrangeUpperTimeStep, controlSectionCount, trials, maxAllowedAbsFractionalVariance)
    End Function

    ''' <summary>
    ''' Scores evenly spaced time steps starting at minTimeStepSeconds and returns the one whose
    ''' worst-pipe variance is smallest. sectionCount is copied into the result as given, not
    ''' recomputed.
    ''' </summary>
    Private Function SearchForLowestModelVarianceInTimeStepRange(minTimeStepSeconds As Single,
                                                             maxTimeStepSeconds As Single,
                                                             sectionCount As Integer,
                                                             trials As Integer,
                                                             maxAllowedAbsFractionalVariance As Single) As SectionSearchResult

        Dim TimeStepStep = (maxTimeStepSeconds - minTimeStepSeconds) / (trials - 1)

        Dim lowModelVariance As Single = Single.PositiveInfinity

        Dim lowModelVarianceTimeStepSeconds As Single = 0

        Dim lowModelVariancePipeTag As Integer = -1

        Dim lowAvgModelVariance As Single = Single.PositiveInfinity

        Dim bestLock As New Object

        ' Parallel.For excludes its upper bound, so i runs from 0 to trials - 2, and the last step
        ' tried is one spacing below maxTimeStepSeconds.
        Parallel.For(0, trials - 1, Sub(i)
                                        Dim localTestTimeStep As Single = minTimeStepSeconds + i * TimeStepStep
                                        Dim localVariance = CalcModelVarianceForTimestep(localTestTimeStep)
                                        ' The trials run at once, so the best so far is tested and replaced under a lock.
                                        SyncLock bestLock
                                            ' With strict less-than, a tie keeps whichever trial
                                            ' took the lock first, and that depends on thread
                                            ' timing.
                                            If Math.Abs(localVariance.MaxAbsFractionalVariance) < lowModelVariance Then
                                                lowModelVariance = Math.Abs(localVariance.MaxAbsFractionalVariance)
                                                lowModelVarianceTimeStepSeconds = localTestTimeStep
                                                lowModelVariancePipeTag = localVariance.MaxAbsFractionalVariancePipeTag
                                                lowAvgModelVariance = localVariance.AvgAbsFractionalVariance
                                            End If
                                        End SyncLock

                                    End Sub)

        ' If no trial beats positive infinity, the result carries a time step of 0 and a pipe tag
        ' of -1.
        Return New SectionSearchResult(lowModelVarianceTimeStepSeconds,
                                          lowModelVariance,
                                          lowAvgModelVariance,
                                          sectionCount,
                                          lowModelVariancePipeTag,
                                          maxAllowedAbsFractionalVariance)
    End Function

    ''' <summary>
    ''' Scores one time step over counted non-connector pipes. Each pipe gets a rounded section
    ''' count of at least 1, and its variance is implied wave speed over real wave speed minus one.
    ''' Example: 1000 ft at 4000 ft/s and 0.06 s gives 0.25/0.06 = 4.17, rounded to 4, so the
    ''' implied speed is 1000/0.24 = 4166.7 ft/s and the variance is 0.042.
    ''' </summary>
    Private Function CalcModelVarianceForTimestep(timeStepSeconds As Single) As ModelVarianceInfo
        ' Starting at negative infinity makes the first counted pipe become the maximum.
        Dim maxModelVariance As Single = Single.NegativeInfinity
        Dim sumAbsModelVariance As Single = 0

        Dim elementCount As Integer = 0
        Dim maxVariancePipeTag As Integer = -1

        For i = 0 To _pipeTag.Length - 1

            Dim wavetimeDivTime As Single
            Dim wavetimeDivTimeInteger As Integer

            Dim modelBasedWavespeed As Single
            Dim modelVariance As Single

            If _pipeIgnoreVariance(i) Then Continue For
            If _pipeIsZeroLengthConnector(i) Then Continue For

            elementCount += 1

            wavetimeDivTime = _pipeWaveTime(i) / timeStepSeconds
            wavetimeDivTimeInteger = wavetimeDivTime
            If wavetimeDivTimeInteger <= 0 Then wavetimeDivTimeInteger = 1

            modelBasedWavespeed = (_pipeLengthFeet(i) / (wavetimeDivTimeInteger * timeStepSeconds))
            modelVariance = (modelBasedWavespeed / _pipeWavespeedFeetPerSecond(i) - 1)

            sumAbsModelVariance += Math.Abs(modelVariance)

            If Math.Abs(modelVariance) > maxModelVariance Then
                maxModelVariance = Math.Abs(modelVariance)
                maxVariancePipeTag = _pipeTag(i)
            End If
        Next

        Return New ModelVarianceInfo(maxModelVariance,
                                         sumAbsModelVariance / elementCount,
                                         maxVariancePipeTag)
    End Function

    ''' <summary>
    ''' Outcome of one scored time step. AvgFractionalVariance receives the mean absolute variance,
    ''' and AllowedAbsFractionalVariance is carried along but not checked here.
    ''' </summary>
    Class SectionSearchResult
        Public ReadOnly Property TimeStepSeconds As Single
        Public ReadOnly Property MaxAbsFractionalVariance As Single
        Public ReadOnly Property AvgFractionalVariance As Single
        Public ReadOnly Property SectionCount As Integer
        Public ReadOnly Property MaxAbsFractionalVariancePipeTag As Integer
        Public ReadOnly Property AllowedAbsFractionalVariance As Single

        Public Sub New(timeStepSeconds As Single,
                       maxAbsFractionalVariance As Single,
                       avgFractionalVariance As Single,
                       sectionCount As Integer,
                       maxAbsFractionalVariancePipeTag As Integer,
                       allowedAbsFractionalVariance As Single)

            Me.TimeStepSeconds = timeStepSeconds
            Me.MaxAbsFractionalVariance = maxAbsFractionalVariance
            Me.AvgFractionalVariance = avgFractionalVariance
            Me.SectionCount = sectionCount
            Me.MaxAbsFractionalVariancePipeTag = maxAbsFractionalVariancePipeTag
            Me.AllowedAbsFractionalVariance = allowedAbsFractionalVariance

        End Sub
    End Class

    ''' <summary>
    ''' One pipe's row from CalculateDetails; unlike the other result types, Variance here is
    ''' signed.
    ''' </summary>
    Public Class DetailResult
        Public ReadOnly Property LengthFeet As Single
        Public ReadOnly Property WavespeedFeetPerSecond As Single
        Public ReadOnly Property IdealSectionCount As Single
        Public ReadOnly Property IntegerSectionCount As Integer
        Public ReadOnly Property Variance As Single
        Public ReadOnly Property ModifiedWavespeedFeetPerSecond As Single
        Public ReadOnly Property Tag As Integer
        Public ReadOnly Property VarianceWasIgnored As Boolean
        Public ReadOnly Property Index As Integer

        Public Sub New(lengthFeet As Single, wavespeedFeetPerSecond As Single, idealSectionCount As Single, integerSectionCount As Integer, variance As Single, modifiedWavespeedFeetPerSecond As Single, tag As Integer, varianceWasIgnored As Boolean)
            Me.LengthFeet = lengthFeet
            Me.WavespeedFeetPerSecond = wavespeedFeetPerSecond
            Me.IdealSectionCount = idealSectionCount
            Me.IntegerSectionCount = integerSectionCount
            Me.Variance = variance
            Me.ModifiedWavespeedFeetPerSecond = modifiedWavespeedFeetPerSecond
            Me.Tag = tag
            Me.VarianceWasIgnored = varianceWasIgnored
        End Sub

    End Class
    ''' <summary>
    ''' Scoring of one time step from CalcModelVarianceForTimestep; both the maximum and the mean
    ''' are taken over absolute variances.
    ''' </summary>
    Public Class ModelVarianceInfo
        Public ReadOnly Property MaxAbsFractionalVariance As Single
        Public ReadOnly Property AvgAbsFractionalVariance As Single
        Public ReadOnly Property MaxAbsFractionalVariancePipeTag As Integer

        Public Sub New(maxAbsFractionalVariance As Single, avgAbsFractionalVariance As Single, maxAbsFractionalVariancePipeTag As Integer)
            Me.MaxAbsFractionalVariance = maxAbsFractionalVariance
            Me.AvgAbsFractionalVariance = avgAbsFractionalVariance
            Me.MaxAbsFractionalVariancePipeTag = maxAbsFractionalVariancePipeTag
        End Sub
    End Class

End Class
