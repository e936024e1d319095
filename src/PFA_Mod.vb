' Sets up and evaluates pulsation frequency analysis for a piping model. It reads the flow at a
' chosen pump or assigned-flow junction, then writes either a square pulse or one reciprocating
' pump cycle into that junction's transient data. After a run, it turns the stored pressure or
' force histories into spectra. GetPulseDataFromJunction fills the module's initial-flow field,
' which GeneratePulse, ApplyPulse and CheckPFADataIsConsistent read, so it has to run before them.
' GetPFAFrequencyData and GetForceVsFrequencyData rebuild module-level DataTables by passing each
' history through FFTData, and return sorted DataViews. IsPFADefined and
' RuntimePulsationSummaryCriteriaCheck gate the inputs, and CheckAPI674 compares the spectra with
' a limit curve and a vapor-pressure margin and reports the results through the message manager.
Option Strict Off
Option Explicit On


Imports System
Imports System.Windows.Forms
Imports NationalInstruments
Imports NationalInstruments.Analysis.Dsp
Imports System.Math

Module PFA_Mod

    'This module contains nearly all of the calculations of pulse magnitudes,
    'frequency-dependent data and interaction with the PFA panel.

    Friend frmPFAFloat As New System.Windows.Forms.Form


    '---------- Private Module-level variables ------------

    Private FrequencyResponseDataTable As DataTable
    ''' <summary>
    ''' Both tables get a fresh instance on each GetPFAFrequencyData or GetForceVsFrequencyData
    ''' call. The AddRowTo functions write into whichever instance is current, so those functions
    ''' assume the matching table has already been assigned.
    ''' </summary>
    Private ForceVsFrequencyDataTable As DataTable


    '---------- End Private Module-level variables --------


    '--------- Friend Properties ------------

    'Property to indicate whether or not the "Edited" flag
    'should be set to true when the user makes a change to the harmonic headers.
    Private mvarChangeHarmonicHeaders As Boolean = False
    Friend Property ChangeHarmonicHeaders() As Boolean
        Get
            ChangeHarmonicHeaders = mvarChangeHarmonicHeaders
        End Get
        Set(ByVal Value As Boolean)
            mvarChangeHarmonicHeaders = Value
        End Set
    End Property

    ''' <summary>
    ''' Steady flow at the pulse junction, in that junction's own flow units, captured by
    ''' GetPulseDataFromJunction. GeneratePulse converts it into the requested units, and
    ''' CheckPFADataIsConsistent compares it with the junction and its transient table. It keeps its
    ''' last value when the junction is not an eligible type.
    ''' </summary>
    Private mvarInitialSteadyStateFlow As Single

    '--------- End Friend Properties ------------


    ''' <summary>
    ''' Looks up and returns all pulse information
    ''' </summary>
    ''' <remarks>We always look up and use current flow as "initial" flow.</remarks>
    Friend Sub GetPulseDataFromJunction(ByRef LocalPFAParams As ComponentData.PFAParamsStruct)

        'PFAUserPulseMagnitudeValue is an increment, or -1.

        If LocalPFAParams.PFAPulseLocationTag <= 0 Then Exit Sub

        ' An empty junction slot for the tag stops the method with nothing changed, including the
        ' pulse level.
        If JctObj(JctIndexFromTag(LocalPFAParams.PFAPulseLocationTag)) Is Nothing Then Exit Sub

        'at this point, we are applying a pulse to a junction that already exists on the screen
        With JctObj(JctIndexFromTag(LocalPFAParams.PFAPulseLocationTag))

            Select Case .JctType

                Case ComponentData.JunctionTypeEnum.jctPump

                    ' Pumps that are not fixed-flow leave the index, the stored flow and the units
                    ' untouched, so the magnitude below uses whatever flow was stored last.
                    If .JPump.IsFixedFlowPump Then
                        LocalPFAParams.PFAPulseLocationJctIndex = JctIndexFromTag(LocalPFAParams.PFAPulseLocationTag)

                        'currently PFA only works with FIXED FLOW pumps
                        mvarInitialSteadyStateFlow = .JPump.DesignFlowHead

                        LocalPFAParams.PFAPulseMagnitudeUnits = .JPump.DesignFlowHeadUnits

                    End If

                Case ComponentData.JunctionTypeEnum.jctFlowKnown

                    With .JFlowKnown

                        ' Other assigned-flow types fall through without setting the index, flow
                        ' or units, so they are handled the same way as non-fixed-flow pumps.
                        Select Case .FlowType

                            'applying a pulse is valid with the following types of assigned flows
                            Case ComponentData.AssignedFlowTypeEnum.FlowVolumeRate, _
                                    ComponentData.AssignedFlowTypeEnum.FlowMassRate

                                LocalPFAParams.PFAPulseLocationJctIndex = JctIndexFromTag(LocalPFAParams.PFAPulseLocationTag)

                                mvarInitialSteadyStateFlow = .Flow
                                LocalPFAParams.PFAPulseMagnitudeUnits = .FlowUnits

                        End Select

                    End With

            End Select

        End With 'junction where pulse will be applied


        Select Case LocalPFAParams.PFAPulseMagnitudeType

            Case ComponentData.PFAParamsStruct.PulseMagnitudeType.AutomaticallyCalculated
                'value is set from code
                LocalPFAParams.PFAPulseMagnitudeValue = 2 * mvarInitialSteadyStateFlow
                ' Marks the user value as not in use for the automatic case.
                LocalPFAParams.PFAUserPulseMagnitudeValue = -1

            Case ComponentData.PFAParamsStruct.PulseMagnitudeType.UserSpecified
                ' A zero increment is accepted and makes the pulse level equal to the steady flow.
                If LocalPFAParams.PFAUserPulseMagnitudeValue >= 0 Then
                    'the user value is an INCREMENT
                    LocalPFAParams.PFAPulseMagnitudeValue = LocalPFAParams.PFAUserPulseMagnitudeValue + mvarInitialSteadyStateFlow
                Else
                    LocalPFAParams.PFAPulseMagnitudeValue = -1
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Returns estimate of max frequency that should be considered
    ''' </summary>
    ''' <param name="NumberOfHeads">Number of pump heads (1 = simplex, 2 = duplex, ...).</param>
    ''' <param name="Speed_RPM">Max expected speed, in revs-per-minute</param>
    ''' <param name="SpeedBuffer_Percent">Buffer on Speed_RPM, in % (10% = 10.0)</param>
    ''' <returns>Cutoff frequency, or -1 in case of error</returns>
    Friend Function EstimateCutoffFrequency(ByVal NumberOfHeads As Single, _
                                   ByVal Speed_RPM As Single, _
                                   ByVal SpeedBuffer_Percent As Single) As Single

        ' Fewer than one head, a non-positive speed or a negative buffer return -1, and callers
        ' treat any result of 0 or less as having no valid cutoff.
        If NumberOfHeads < 1 OrElse Speed_RPM <= 0 OrElse SpeedBuffer_Percent < 0 Then
            Return -1
        Else
            ' This is six times the head-passing rate in Hz, raised by the buffer. For 3 heads at
            ' 300 rpm with a 10 percent buffer: 3 * 300 / 60 = 15 Hz, times 6 = 90 Hz, times 1.1 =
            ' 99 Hz.
            Return 6 * NumberOfHeads * Speed_RPM * (1 + (SpeedBuffer_Percent / 100)) / 60
        End If

    End Function

    ''' <summary>
    ''' Apply square pulse at pump location
    ''' </summary>
    ''' <param name="LocalPFAParams">Local PFA input parameters structure</param>
    ''' <param name="TimeStepFromAnalysisSetup">Time step, in specified time
    ''' step units</param>
    ''' <param name="ShowForcingFunctionApplicationMessage">OUTPUT variable,
    ''' passed BYREF.</param>
    Friend Sub ApplyPulse(ByRef LocalPFAParams As ComponentData.PFAParamsStruct, _
        Optional ByVal TimeStepFromAnalysisSetup As Single = -1, _
        Optional ByRef ShowForcingFunctionApplicationMessage As Boolean = True)

        Dim JctIndex As Integer
        Dim TransientCt As Integer = 0
        Dim TempDataSet As New RawDataSet
        Dim PulseUnits As String


        ' These are the same guards as in GetPulseDataFromJunction. Leaving here keeps
        ' ShowForcingFunctionApplicationMessage at the value the caller passed in.
        If LocalPFAParams.PFAPulseLocationTag <= 0 Then Exit Sub

        If JctObj(JctIndexFromTag(LocalPFAParams.PFAPulseLocationTag)) Is Nothing Then Exit Sub

        'at this point, we are applying a pulse to a junction that already exists on the screen
        ShowForcingFunctionApplicationMessage = True

        'make sure we have latest PFA pulse magnitude data from
        'associated junction currently on screen
        GetPulseDataFromJunction(LocalPFAParams)

        ' The refresh above has to come first, because it sets the stored steady flow, the
        ' absolute pulse level and its units, and GeneratePulse reads all three.
        JctIndex = JctIndexFromTag(LocalPFAParams.PFAPulseLocationTag)


        'create the pulse
        TempDataSet = GeneratePulse(LocalPFAParams, LocalPFAParams.PFAPulseMagnitudeUnits, False)

        TempDataSet.CleanRepeatedDataPoints()

        ' Only the first transient slot is written. SetupArraysInSolverUnits below names slot 0
        ' directly, which matches only while this stays 0.
        TransientCt = 0 'only looking at first transient

        ' Only assigned-flow junctions and fixed-flow pumps are written; any other junction type
        ' is left unchanged by this method.
        Select Case JctObj(JctIndex).JctType

            Case ComponentData.JunctionTypeEnum.jctFlowKnown

                With JctObj(JctIndex).JFlowKnown

                    'see if we can avoid (relatively expensive) repainting operation
                    If JctObj(JctIndex).JFlowKnown.TransientData(TransientCt).Equals(TempDataSet) Then
                        ' An identical pulse already in place lets the caller skip the repaint.
                        ' The data is still cleared and rewritten below either way.
                        ShowForcingFunctionApplicationMessage = False
                    End If

                    .ClearAllTransientData(TransientCt, False, 1)

                    .TransientData(TransientCt).CopyMeFrom(TempDataSet)

                    ' Builds the solver-unit arrays after the copy, so they reflect the new pulse
                    ' points rather than the old table.
                    .TransientData(0).SetupArraysInSolverUnits(-1, -1, -1, False, -1)

                    ' The junction is flagged as carrying a transient and its label is refreshed
                    ' only after its data is in place.
                    JctObj(JctIndex).SetupTransientData(True)
                    JctObj(JctIndex).TransientExists = True
                    JctObj(JctIndex).UpdateJctLabel(True)

                    ' The pulse is a single event: it does not repeat, has no special condition,
                    ' uses given values rather than percentages, and counts its times from the
                    ' start of the transient.
                    .RepeatTransient(TransientCt) = False
                    .TransientSpecialCondition = ComponentData.JctFlowKnownTransientSpecialEnum.None

                    'applies to props other than curve
                    .PctDependentValues = ComponentData.SpecifyDepValPctEnum.GivenValues

                    'applies to flows
                    .AbsoluteTime = ComponentData.AssumeTimeEnum.FromTransientStart

                    'y units
                    PulseUnits = LocalPFAParams.PFAPulseMagnitudeUnits
                    ' Units that CommonStrings does not recognise are stored as None rather than
                    ' as an unknown string.
                    If CommonStrings.UnitsExist(PulseUnits) Then
                        .TransientData(TransientCt).YUnits(1) = PulseUnits
                    Else
                        .TransientData(TransientCt).YUnits(1) = "None"
                    End If

                    'both of these are always turned off
                    .Periodic = ComponentData.JctPeriodicFlagEnum.NotPeriodic
                    .ChoppedSine = ComponentData.JctChoppedSineEnum.NotChoppedSine

                End With

            ' Pumps get the same treatment as assigned flows, but only when fixed-flow, and they
            ' also have their transient model set to time-dependent.
            Case ComponentData.JunctionTypeEnum.jctPump

                With JctObj(JctIndex).JPump

                    If .IsFixedFlowPump Then

                        'see if we can avoid (relatively expensive) repainting operation
                        If JctObj(JctIndex).JPump.TransientData(TransientCt).Equals(TempDataSet) Then
                            ShowForcingFunctionApplicationMessage = False
                        End If

                        .ClearAllTransientData(TransientCt, False)

                        .TransientData(TransientCt).CopyMeFrom(TempDataSet)

                        .TransientData(0).SetupArraysInSolverUnits(-1, -1, -1, False, -1)

                        JctObj(JctIndex).SetupTransientData(True)
                        JctObj(JctIndex).TransientExists = True
                        JctObj(JctIndex).UpdateJctLabel(True)

                        .RepeatTransient(TransientCt) = False
                        .TransientSpecialCondition = ComponentData.JctFlowKnownTransientSpecialEnum.None

                        'applies to props other than curve
                        .PctDependentValues = ComponentData.SpecifyDepValPctEnum.GivenValues

                        'applies to flows
                        .AbsoluteTime = ComponentData.AssumeTimeEnum.FromTransientStart

                        ' Sets the pump's transient model to time-dependent so that it follows the
                        ' table just written.
                        .TransientModel = ComponentData.JctPumpModelEnum.TimeDependent

                        'y units
                        PulseUnits = LocalPFAParams.PFAPulseMagnitudeUnits
                        If CommonStrings.UnitsExist(PulseUnits) Then
                            .TransientData(TransientCt).YUnits(1) = PulseUnits
                        Else
                            .TransientData(TransientCt).YUnits(1) = "None"
                        End If

                        'both of these are always turned off
                        .Periodic = ComponentData.JctPeriodicFlagEnum.NotPeriodic
                        .ChoppedSine = ComponentData.JctChoppedSineEnum.NotChoppedSine

                    End If

                End With

        End Select

    End Sub

    ''' <summary>
    ''' Generates and returns a square pulse at the currently specified location
    ''' </summary>
    ''' <param name="LocalPFAParams">Local PFA input parameters structure</param>
    ''' <param name="FlowUnits">Flow units for returned pulse.</param>
    ''' <param name="IsForFFT">If TRUE, the pulse is returned as a change from
    ''' the initial flow (zero before and after the pulse). This is used for
    ''' processing frequency response data.</param>
    ''' <returns>Square pulse</returns>
    Friend Function GeneratePulse(ByRef LocalPFAParams As ComponentData.PFAParamsStruct, _
        ByVal FlowUnits As String, _
        Optional ByVal IsForFFT As Boolean = False) As RawDataSet

        ' Becomes True once both pulse points are written; every later step then returns to the
        ' base value.
        Dim DidGeneratePulse As Boolean = False
        Dim InitialTime As Double
        Dim InitialFlow As Double
        Dim PulseFlow As Double
        Dim StepTime As Decimal
        Dim TimeIndex As Integer
        Dim StartTime_S As Single
        ' Counts down the pulse points, so the pulse always spans exactly two time steps once the
        ' start is reached.
        Dim RemainingRepeats As Integer = 2

        ' This instance is created before the checks, but the two guard cases return Nothing
        ' instead, so callers must be ready for a Nothing result.
        GeneratePulse = New RawDataSet

        Select Case True

            Case LocalPFAParams.PFAPulseLocationTag = 0
                Return Nothing
            Case JctIndexFromTag(LocalPFAParams.PFAPulseLocationTag) = 0
                Return Nothing

            Case Else

                With GeneratePulse

                    ' A single Y group is used: column 1 holds the flow or the flow change, and X
                    ' holds time in the transient's time-step units.
                    .ResetNumYGroups(1)

                    .XUnits = ComponentData.TransientControl.TimeStepUnits
                    .YUnits(1) = FlowUnits

                End With

                'start time in time step units
                StartTime_S = LocalPFAParams.PFAPulseStartTime * _
                    Units_Mod.GetConversionFactor(Units_Mod.UnitClassEnum.TimeClass, _
                                                LocalPFAParams.PFAPulseStartTimeUnits, _
                                                ComponentData.TransientControl.TimeStepUnits)

                ' The start time, already converted to time-step units, passes through its string
                ' form into a Double. StepTime below is compared against this value.
                InitialTime = CommonNumbers.CDouble(StartTime_S.ToString, False, False)

                'convert the initial and pulse flows to the requested units
                With JctObj(JctIndexFromTag(LocalPFAParams.PFAPulseLocationTag))

                    ' For each eligible junction, both the stored steady flow and the absolute
                    ' pulse level are converted from the junction's units into FlowUnits.
                    ' StartTime_S is reused as the Single holder for each converted value. Any
                    ' other junction leaves both flows at 0.
                    Select Case .JctType

                        Case ComponentData.JunctionTypeEnum.jctFlowKnown

                            With .JFlowKnown

                                Select Case .FlowType

                                    Case ComponentData.AssignedFlowTypeEnum.FlowVolumeRate

                                        ' A volume-rate assigned flow uses the volume-rate
                                        ' conversion from the junction's units to FlowUnits. For
                                        ' example, with a factor of 2, a steady 10 and a pulse
                                        ' level of 20 become 20 and 40.
                                        StartTime_S = mvarInitialSteadyStateFlow * _
                                            Units_Mod.GetConversionFactor(Units_Mod.UnitClassEnum.VolumeRateClass, _
                                                                        .FlowUnits, _
                                                                        FlowUnits)

                                        InitialFlow = CommonNumbers.CDouble(StartTime_S.ToString, False, False)

                                        StartTime_S = LocalPFAParams.PFAPulseMagnitudeValue * _
                                           Units_Mod.GetConversionFactor(Units_Mod.UnitClassEnum.VolumeRateClass, _
                                                                        .FlowUnits, _
                                                                        FlowUnits)

                                        PulseFlow = CommonNumbers.CDouble(CStr(StartTime_S), False, False)


                                    ' A mass-rate assigned flow follows the same steps with the
                                    ' mass-rate conversion class.
                                    Case ComponentData.AssignedFlowTypeEnum.FlowMassRate

                                        StartTime_S = mvarInitialSteadyStateFlow * _
                                            Units_Mod.GetConversionFactor(Units_Mod.UnitClassEnum.MassRateClass, _
                                                                        .FlowUnits, _
                                                                        FlowUnits)

                                        InitialFlow = CommonNumbers.CDouble(StartTime_S.ToString, False, False)

                                        StartTime_S = LocalPFAParams.PFAPulseMagnitudeValue * _
                                            Units_Mod.GetConversionFactor(Units_Mod.UnitClassEnum.MassRateClass, _
                                                                        .FlowUnits, _
                                                                        FlowUnits)

                                        PulseFlow = CommonNumbers.CDouble(StartTime_S.ToString, False, False)

                                End Select

                            End With

                        Case ComponentData.JunctionTypeEnum.jctPump

                            With .JPump

                                If .IsFixedFlowPump Then
                                    ' The pump type picks the conversion class: LPMassFlowPump
                                    ' converts as a volume rate and HPMassFlowPump as a mass rate.
                                    ' Other fixed-flow types leave both flows at 0.
                                    Select Case .PumpType

                                        Case ComponentData.FixedFlowPumpTypeEnum.LPMassFlowPump

                                            StartTime_S = mvarInitialSteadyStateFlow * _
                                                            Units_Mod.GetConversionFactor(Units_Mod.UnitClassEnum.VolumeRateClass, _
                                                                                        .DesignFlowHeadUnits, _
                                                                                        FlowUnits)

                                            InitialFlow = CommonNumbers.CDouble(StartTime_S.ToString, False, False)

                                            StartTime_S = CDbl(LocalPFAParams.PFAPulseMagnitudeValue.ToString) * _
                                                            Units_Mod.GetConversionFactor(Units_Mod.UnitClassEnum.VolumeRateClass, _
                                                                                        .DesignFlowHeadUnits, _
                                                                                        FlowUnits)

                                            PulseFlow = CommonNumbers.CDouble(StartTime_S.ToString, False, False)

                                        Case ComponentData.FixedFlowPumpTypeEnum.HPMassFlowPump

                                            StartTime_S = mvarInitialSteadyStateFlow * _
                                                            Units_Mod.GetConversionFactor(Units_Mod.UnitClassEnum.MassRateClass, _
                                                                                        .DesignFlowHeadUnits, _
                                                                                        FlowUnits)

                                            InitialFlow = CommonNumbers.CDouble(StartTime_S.ToString, False, False)

                                            StartTime_S = LocalPFAParams.PFAPulseMagnitudeValue * _
                                                            Units_Mod.GetConversionFactor(Units_Mod.UnitClassEnum.MassRateClass, _
                                                                                        .DesignFlowHeadUnits, _
                                                                                        FlowUnits)

                                            PulseFlow = CommonNumbers.CDouble(StartTime_S.ToString, False, False)

                                    End Select

                                End If 'IsFixedFlowPump

                            End With
                    End Select
                End With

                ' A pulse requested at time 0 is moved to the first time step, so the row at time
                ' 0 still carries the base value and the pulse fills steps 1 and 2.
                If InitialTime = 0 Then
                    'use one time step if pulse starts at time 0
                    InitialTime = CommonNumbers.CDouble(ComponentData.TransientControl.TimeStep.ToString, False, False)
                End If

                ' Two shapes are produced. One is the absolute flow history for the junction. The
                ' other, for the FFT, is the change from the base flow, which is zero everywhere
                ' except at the two pulse points.
                If Not IsForFFT Then

                    ' One row is made per time step, and AddXYData below fills the one-based rows
                    ' 1 to TotalTimeSteps from step indices 0 upward.
                    GeneratePulse.ReDimNumRows(ComponentData.TransientControl.TotalTimeSteps, False, False)

                    With ComponentData.TransientControl

                        For TimeIndex = 0 To .TotalTimeSteps - 1

                            ' Step times are built in Decimal from the index and the step.
                            ' Example: with a step of 0.01 and a start of 0.025, the base flow
                            ' sits at 0, 0.01 and 0.02, the pulse at 0.03 and 0.04, and the base
                            ' flow again from 0.05 on.
                            StepTime = CDec(TimeIndex) * CDec(.TimeStep)

                            Select Case StepTime
                                Case Is < InitialTime

                                    'initial flow before the pulse
                                    GeneratePulse.AddXYData(TimeIndex * .TimeStep, _
                                                            CommonNumbers.CSingle(InitialFlow.ToString, False, False), 1, TimeIndex + 1, False)


                                Case Is >= InitialTime

                                    'the pulse lasts exactly two points
                                    If Not DidGeneratePulse Then
                                        GeneratePulse.AddXYData(TimeIndex * .TimeStep, _
                                                                CommonNumbers.CSingle(PulseFlow.ToString, False, False), 1, TimeIndex + 1, False)
                                        RemainingRepeats = RemainingRepeats - 1
                                        If RemainingRepeats = 0 Then
                                            DidGeneratePulse = True
                                        End If
                                    Else
                                        GeneratePulse.AddXYData(TimeIndex * .TimeStep, _
                                                                CommonNumbers.CSingle(InitialFlow.ToString, False, False), 1, TimeIndex + 1, False)
                                    End If

                            End Select

                        Next 'TimeIndex

                    End With

                Else 'IsForFFT is true

                    ' The FFT shape uses the same row count and time axis, so its block is as long
                    ' as the pressure block it is later divided into.
                    GeneratePulse.ReDimNumRows(ComponentData.TransientControl.TotalTimeSteps, False, False)

                    With ComponentData.TransientControl

                        For PulseIndex As Integer = 0 To ComponentData.TransientControl.TotalTimeSteps - 1

                            Dim PulseTime As Decimal = CDec(PulseIndex) * CDec(.TimeStep)

                            Select Case PulseTime
                                Case Is < InitialTime

                                    'no change before the pulse
                                    GeneratePulse.AddXYData(PulseIndex * .TimeStep, _
                                                            CommonNumbers.CSingle(CStr(0), False, False), 1, PulseIndex + 1, False)


                                Case Is >= InitialTime
                                    'change from the initial flow for exactly two points
                                    If DidGeneratePulse = False Then
                                        ' Each pulse point holds PulseFlow minus InitialFlow. With
                                        ' a steady 50 and the automatic level of 100, that is 50
                                        ' at both points.
                                        GeneratePulse.AddXYData(PulseIndex * .TimeStep, _
                                                            CommonNumbers.CSingle(PulseFlow.ToString, False, False) - CommonNumbers.CSingle(InitialFlow.ToString, False, False), 1, PulseIndex + 1, False)
                                        RemainingRepeats = RemainingRepeats - 1
                                        If RemainingRepeats = 0 Then
                                            DidGeneratePulse = True
                                        End If

                                    Else
                                        GeneratePulse.AddXYData(PulseIndex * .TimeStep, _
                                                           CommonNumbers.CSingle(CStr(0), False, False), 1, PulseIndex + 1, False)
                                    End If

                            End Select

                        Next 'PulseIndex

                    End With

                End If 'If Not IsForFFT Then

        End Select

    End Function


    ''' <summary>
    ''' Computes FFT of input data.
    ''' </summary>
    ''' <param name="DataToFFT">REQUIRED - Data in time domain</param>
    ''' <param name="BlockSize">REQUIRED - Number of points to transform</param>
    ''' <param name="SampleRate">REQUIRED - Sample frequency, 1/Dt.
    ''' Lowest positive frequency is equal to SampleRate/BlockSize.</param>
    ''' <param name="FrequencyList">REQUIRED - Populated in this function.</param>
    ''' <param name="MagnitudeList">REQUIRED - Populated in this function.</param>
    ''' <param name="ComplexDataArrayReturned">OPTIONAL - Returns the
    ''' complex FFT of the input data.</param>
    ''' <param name="forFRF">If True, the data is taken from index 0;
    ''' otherwise it is taken from index 1.</param>
    ''' <param name="makeAmplitudePeakToPeak">If True, then the amplitude
    ''' will return as Peak to Peak amplitude which is twice that of 
    ''' the peak amplitude.</param>
    Friend Sub FFTData(ByVal DataToFFT() As Single, _
                    ByVal BlockSize As Integer, _
                    ByVal SampleRate As Double, _
                    ByRef FrequencyList As List(Of Double), _
                    ByRef MagnitudeList As List(Of Double), _
                    Optional ByRef ComplexDataArrayReturned() As ComplexDouble = Nothing, _
                    Optional ByVal forFRF As Boolean = False, _
                    Optional ByVal makeAmplitudePeakToPeak As Boolean = False)

        Dim BinMagnitude As Double
        ' The declared sizes matter only for RealValues and ImagValues: ConvertAll replaces
        ' InputValues and ComposeArray replaces ComplexData. ImagValues is never written, so the
        ' imaginary part stays zero.
        Dim ComplexData(BlockSize - 1) As ComplexDouble
        Dim RealValues(BlockSize - 1) As Double
        Dim InputValues(BlockSize - 1) As Double
        Dim ImagValues(BlockSize - 1) As Double

        'converting single precision input to double precision inputs
        ' Going through the string keeps the decimal digits the Single shows. For example, 0.1F
        ' becomes 0.1 rather than 0.100000001490116.
        InputValues = Array.ConvertAll(Of Single, Double)(DataToFFT, Function(ByVal f As Single) Double.Parse(CStr(f)))

        ' The source must hold BlockSize values from the chosen start, which means BlockSize
        ' elements when forFRF is True and BlockSize + 1 otherwise, or Array.Copy throws. Pressure
        ' and force histories here place their first value at index 1, while the pulse array
        ' starts at 0.
        If forFRF = True Then
            'copy BlockSize elements starting from index 0
            Array.Copy(InputValues, 0, RealValues, 0, BlockSize)

        Else
            'copy BlockSize elements starting from index 1
            Array.Copy(InputValues, 1, RealValues, 0, BlockSize)
        End If

        'there is no imaginary data
        ComplexData = ComplexDouble.ComposeArray(RealValues, ImagValues)

        ' Transforms the block in place. All BlockSize bins are kept, including the mirrored upper
        ' half above SampleRate / 2.
        Transforms.Fft(ComplexData)

        ' The caller receives the unscaled complex bins, so a ratio of two such arrays carries
        ' none of the 2/N or 4/N factors applied to the magnitudes below.
        ComplexDataArrayReturned = ComplexData

        For j As Integer = 0 To BlockSize - 1

            ' Bin j sits at j * SampleRate / BlockSize. With 1000 samples at 1000 Hz, the spacing
            ' is 1 Hz and the last bin is at 999 Hz.
            FrequencyList.Add(j * SampleRate / BlockSize)

            BinMagnitude = ComplexData(j).Magnitude

            ' A sine of amplitude 1 that fits a whole number of cycles into the block has a bin
            ' magnitude of N/2. It is reported as 1 with 2/N and as 2 with 4/N, the peak-to-peak
            ' value. The 0 Hz bin receives the same factor, so it reads twice the mean in peak
            ' mode.
            If makeAmplitudePeakToPeak = True Then
                MagnitudeList.Add((4 / BlockSize) * BinMagnitude)
            Else
                MagnitudeList.Add((2 / BlockSize) * BinMagnitude)
            End If

        Next 'j
    End Sub

#Region "Pressure Frequency Response Dataset and Table"
    ''' <summary>
    ''' Builds an empty table with pipe, section, running point index, frequency (Argument) and
    ''' value. The first three columns form the key, so each point index can occur only once per
    ''' station.
    ''' </summary>
    Friend Function InitializeFrequencyResponseDataTable() _
    As DataTable

        Dim FreqRespDT As New DataTable
        Dim ColPipe As New System.Data.DataColumn("Pipe", GetType(Integer))
        Dim ColPipeSection As New System.Data.DataColumn("Section", GetType(Integer))
        Dim ColPointIndex As New System.Data.DataColumn("PointIndex", GetType(Integer))
        Dim ColFreq As New System.Data.DataColumn("Argument", GetType(Double))
        Dim ColPress As New System.Data.DataColumn("Value", GetType(Double))

        'Add the columns in the table to the .Columns collection.
        FreqRespDT.Columns.Add(ColPipe)
        FreqRespDT.Columns.Add(ColPipeSection)
        FreqRespDT.Columns.Add(ColPointIndex)
        FreqRespDT.Columns.Add(ColFreq)
        FreqRespDT.Columns.Add(ColPress)

        'Create a collection of DataColumn objects for the primary keys.
        Dim primaryKeys(2) As DataColumn
        primaryKeys(0) = FreqRespDT.Columns(0)
        primaryKeys(1) = FreqRespDT.Columns(1)
        primaryKeys(2) = FreqRespDT.Columns(2)

        'Set the PrimaryKey property with the collection of DataColumn objects.
        FreqRespDT.PrimaryKey = primaryKeys

        'Return the DataTable.
        Return FreqRespDT

    End Function

    ''' <summary>
    ''' Appends one row to the module-level table, which GetPFAFrequencyData must have created
    ''' first, since NewRow is called outside the Try. A row whose pipe, section and index repeat an
    ''' existing key makes Rows.Add throw, and the function then returns False with nothing added.
    ''' </summary>
    Friend Function AddRowToFrequencyResponseDataTable(ByVal pipe As Integer, _
                                            ByVal section As Integer, _
                                            ByVal index As Integer, _
                                            ByVal x As Double, _
                                            ByVal y As Double) As Boolean

        Dim NewRow1 As DataRow

        NewRow1 = FrequencyResponseDataTable.NewRow()

        Try
            NewRow1.Item(0) = pipe
            NewRow1.Item(1) = section
            NewRow1.Item(2) = index
            NewRow1.Item(3) = x
            NewRow1.Item(4) = y
            FrequencyResponseDataTable.Rows.Add(NewRow1)
            Return True
        Catch ex As Exception


            Return False
        End Try

    End Function

#End Region

#Region "Force Set vs. Frequency Dataset and Table"

    ''' <summary>
    ''' Uses the same layout for force sets, keyed on the set name and the point index.
    ''' </summary>
    Friend Function InitializeForceVsFrequencyTable() _
    As DataTable

        Dim forceFreqDT As New DataTable
        Dim ColForceSetName As New System.Data.DataColumn("ForceSetName", GetType(String))
        Dim ColPointIndex As New System.Data.DataColumn("PointIndex", GetType(Integer))
        Dim ColFreq As New System.Data.DataColumn("Argument", GetType(Double))
        Dim ColValue As New System.Data.DataColumn("Value", GetType(Double))

        'Add the columns in the table to the .Columns collection.
        forceFreqDT.Columns.Add(ColForceSetName)
        forceFreqDT.Columns.Add(ColPointIndex)
        forceFreqDT.Columns.Add(ColFreq)
        forceFreqDT.Columns.Add(ColValue)

        'Create a collection of DataColumn objects for the primary keys.
        Dim primaryKeys(1) As DataColumn
        primaryKeys(0) = forceFreqDT.Columns(0)
        primaryKeys(1) = forceFreqDT.Columns(1)

        'Set the PrimaryKey property with the collection of DataColumn objects.
        forceFreqDT.PrimaryKey = primaryKeys

        'Return the DataTable.
        Return forceFreqDT

    End Function

    ''' <summary>
    ''' Appends one row to the force table. It returns False, adding nothing, when the name and
    ''' index repeat an existing key or when any item assignment fails.
    ''' </summary>
    Friend Function AddRowToForceVsFrequencyTable(ByVal forceSetName As String, _
                                                  ByVal index As Integer, _
                                                  ByVal x As Double, _
                                                  ByVal y As Double) As Boolean

        Dim NewRow1 As DataRow

        NewRow1 = ForceVsFrequencyDataTable.NewRow()

        Try
            NewRow1.Item(0) = forceSetName
            NewRow1.Item(1) = index
            NewRow1.Item(2) = x
            NewRow1.Item(3) = y
            ForceVsFrequencyDataTable.Rows.Add(NewRow1)
            Return True
        Catch ex As Exception


            Return False
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Returns DataView of pressure frequency amplitude data at pipe stations of interest
    ''' </summary>
    ''' <param name="PipesAndSections"></param>
    ''' <param name="PressureUnits"></param>
    ''' <param name="FlowUnits"></param>
    ''' <returns>DataView</returns>
    ''' <remarks>Initializes the datatable, and then provides a
    ''' view filtered by only the pipe and sections
    ''' selected. Also, sorted by increasing order of pipe and section.</remarks>
    Friend Function GetPFAFrequencyData(ByVal PipesAndSections As List(Of String), _
                                        ByVal PressureUnits As String, _
                                        ByVal FlowUnits As String) As DataView

        Dim FilterStatement As String
        Dim PtStr As String


        Try

            ' The table is rebuilt from scratch on every call, so no rows from earlier stations or
            ' units remain.
            FrequencyResponseDataTable = InitializeFrequencyResponseDataTable()

            ' Fills the table for every requested station. It must follow the rebuild, because the
            ' row-adding function writes to whatever table the module currently holds.
            ProcessPipeStationPressureData(PipesAndSections, PressureUnits, FlowUnits)

            ' Commits the added rows, so the view below sees them as unchanged current rows.
            FrequencyResponseDataTable.AcceptChanges()

            'build a row filter such as
            '(Pipe = 2 AND Section = 43) OR (Pipe = 4 AND Section = 2) ...
            FilterStatement = ""
            For Each PtStr In PipesAndSections
                ' Each entry is trimmed, upper-cased and stripped of P, and its comma is turned
                ' into the section clause. For example, "P2,43" gives "(Pipe = 2 AND Section = 43)
                ' OR".
                FilterStatement = FilterStatement & "(Pipe = " & PtStr.Trim.ToUpper.Replace("P", "").Replace(",", " AND Section = ") & ") OR"
            Next

            ' An empty list leaves the filter empty, and the view then shows every row.
            If FilterStatement = "" Then
                'we do NOT want to remove any more characters after this point
            Else
                'remove the trailing " OR"
                FilterStatement = FilterStatement.Substring(0, FilterStatement.Length - 3)
            End If

            ' Within each station, point indices follow the order in which frequency bins were
            ' added, so sorting on them keeps each spectrum in rising frequency.
            Return New DataView(FrequencyResponseDataTable, FilterStatement, _
            "Pipe, Section, PointIndex", DataViewRowState.CurrentRows)

        Catch ex As Exception
            ' After the message the function ends without a Return, so callers receive Nothing.
            Common_Mod.ShowMessage(ex, Nothing, "")

        End Try


    End Function

    ''' <summary>
    ''' Get all force forcing function vs. frequency data
    ''' </summary>
    ''' <param name="ForceSetIDs">List of IDs</param>
    ''' <param name="ForceUnits">Force units</param>
    ''' <param name="IncludeMomentum">Include momentum</param>
    ''' <param name="IncludeFriction">Include friction</param>
    ''' <returns>Dataview</returns>
    Friend Function GetForceVsFrequencyData(ByVal ForceSetIDs As List(Of Integer), _
                                            ByVal ForceUnits As String, _
                                            ByVal IncludeMomentum As Boolean, _
                                            ByVal IncludeFriction As Boolean) As DataView

        Try

            ' Like the pressure table, the force table is replaced on every call before it is
            ' filled.
            ForceVsFrequencyDataTable = InitializeForceVsFrequencyTable()

            ProcessForceSetData(ForceSetIDs, IncludeMomentum, IncludeFriction, ForceUnits)

            ForceVsFrequencyDataTable.AcceptChanges()

            ' There is no filter: every processed force set is shown, ordered by name and then by
            ' point index.
            Return New DataView(ForceVsFrequencyDataTable, "", "ForceSetName, PointIndex", DataViewRowState.CurrentRows)

        Catch ex As Exception
            ' Callers receive Nothing after an exception.
            Common_Mod.ShowMessage(ex, Nothing, "")

        End Try

    End Function

    ''' <summary>
    ''' Fills datatable object with FFTs of pressure data at the requested
    ''' pipe stations
    ''' </summary>
    ''' <param name="PipesAndSections">Pipes and Sections in which
    ''' user is interested ("pipe,section").</param>
    ''' <param name="PressureUnits">Pressure units</param>
    ''' <param name="FlowUnits">Flow units of the pulse. If "None", the pressure
    ''' spectrum alone is stored; otherwise the ratio of the pressure spectrum
    ''' to the pulse spectrum is stored.</param>
    Private Sub ProcessPipeStationPressureData(ByVal PipesAndSections As List(Of String), _
                                               ByVal PressureUnits As String, _
                                               ByVal FlowUnits As String)

        Dim FrequencyResolution As Double
        Dim PressureArrayOut() As Single
        Dim EndSectionNumber As Integer
        Dim NumPulsePoints As Integer
        Dim PulseYValues() As Single
        Dim PipeNumbers As New List(Of Integer)
        Dim PipeSectionNumbers As New List(Of Integer)
        ' Shared across all stations, so no two rows get the same key even when a station is
        ' listed twice.
        Dim RowIndex As Integer = 0
        Dim CurrentPipeSection As String
        Dim PipeSectionSplit() As String


        'First get all of the pipe numbers and section numbers into lists.
        For Each CurrentPipeSection In PipesAndSections

            'The first array element is the pipe number, the second element is the 
            'section number
            PipeSectionSplit = CurrentPipeSection.Split(","c)
            ' Each entry has to be plain "pipe,section" integers. CInt throws on anything else,
            ' and GetPFAFrequencyData's handler catches the exception.
            PipeNumbers.Add(CInt(PipeSectionSplit(0)))
            PipeSectionNumbers.Add(CInt(PipeSectionSplit(1)))

        Next

        ' The transient output file stays open for every station and is closed once, after the
        ' loop.
        TransOutFile.OpenFile(False, -1, False, False)

        For StationIndex As Integer = 0 To PipeNumbers.Count - 1

            ' The pipe number is turned into an array index for PipeObj, while the table rows keep
            ' the number itself.
            Dim PipeIndex As Integer = PipeIndexFromTag(PipeNumbers.Item(StationIndex))
            Dim PipeSectionNumber As Integer = PipeSectionNumbers.Item(StationIndex)
            Dim FrequencyList As New List(Of Double)
            Dim MagnitudeList As New List(Of Double)
            Dim PulseFrequencyList As New List(Of Double)
            Dim PulseMagnitudeList As New List(Of Double)
            Dim StartTimeIndex As Integer = 0
            ' The whole run is used: time indices 0 to TotalTimeSteps - 1 make up one FFT block of
            ' TotalTimeSteps points.
            Dim EndTimeIndex As Integer = ComponentData.TransientControl.TotalTimeSteps - 1
            Dim BlockSize As Integer = ComponentData.TransientControl.TotalTimeSteps
            ' The sample rate comes from the time step in seconds, so a step of 0.001 s gives 1000
            ' Hz.
            Dim SampleRate As Single = 1 / ComponentData.TransientControl.TimeStepSeconds
            Dim PulseArray(BlockSize - 1) As Single
            Dim PressureComplexData(BlockSize - 1) As ComplexDouble
            Dim PulseComplexData(BlockSize - 1) As ComplexDouble

            'Get the static pressures over time at the pipe station
            TransOutFile.GetRangePipeWHValues(GlobalDeclarations.transFilePipeEnum.transFilePipePressureStatic, _
                                                PipeObj(PipeIndex).Number, _
                                                PipeSectionNumber, _
                                                EndSectionNumber, _
                                                PressureArrayOut, _
                                                1, _
                                                -1, _
                                                StartTimeIndex, _
                                                EndTimeIndex, _
                                                PressureUnits, False, False, Nothing)

            ' The offset of 1 above puts the first value at index 1, where FFTData starts.
            FFTData(PressureArrayOut, BlockSize, SampleRate, FrequencyList, MagnitudeList, PressureComplexData, False, True)

            ' A FlowUnits value of "None" stores the pressure spectrum as peak-to-peak amplitude.
            ' Any other value stores, bin by bin, the magnitude of the pressure spectrum divided
            ' by the pulse spectrum.
            Select Case FlowUnits

                Case "None"

                    For FreqIndex As Integer = 0 To FrequencyList.Count - 1
                        AddRowToFrequencyResponseDataTable(PipeNumbers(StationIndex), PipeSectionNumber, RowIndex, FrequencyList(FreqIndex), MagnitudeList(FreqIndex))
                        RowIndex = RowIndex + 1
                    Next

                Case Else

                    ' A flag of 0 rebuilds the square pulse as a change from the base flow.
                    ' Otherwise the pulse is the junction's own transient table, repeated until it
                    ' fills the block.
                    If ComponentData.ScenarioMgr.ActiveScenario.ScenarioTypeFlag = 0 Then

                        ' GeneratePulse reads the stored steady flow, so the shared parameters
                        ' must have been refreshed by GetPulseDataFromJunction since the junction
                        ' last changed.
                        Dim PulseDataSet As RawDataSet = GeneratePulse(ComponentData.PFAParameters, FlowUnits, True)

                        For PointIndex As Integer = 0 To BlockSize - 1
                            ' Dataset rows are one-based, so row PointIndex + 1 goes into array
                            ' slot PointIndex.
                            PulseArray(PointIndex) = PulseDataSet.YValue(PointIndex + 1, 1)
                        Next

                    Else

                        Dim TransientPulse As New RawDataSet

                        ' The junction index recorded by GetPulseDataFromJunction selects the
                        ' source. Any other junction type leaves TransientPulse empty.
                        With JctObj(ComponentData.PFAParameters.PFAPulseLocationJctIndex)

                            Select Case .JctType

                                Case ComponentData.JunctionTypeEnum.jctFlowKnown
                                    TransientPulse.CopyMeFrom(JctObj(ComponentData.PFAParameters.PFAPulseLocationJctIndex).JFlowKnown.TransientData(0))

                                Case ComponentData.JunctionTypeEnum.jctPump
                                    TransientPulse.CopyMeFrom(JctObj(ComponentData.PFAParameters.PFAPulseLocationJctIndex).JPump.TransientData(0))

                            End Select

                        End With

                        ' CalcReciprocatingPumpForcingFunction writes one cycle from 0 to 360
                        ' degrees inclusive, so its last row repeats the crank position of the
                        ' first. Dropping that row when the table is shorter than the block lets
                        ' the cycles join without a doubled point.
                        If TransientPulse.NumDataPoints < BlockSize Then TransientPulse.RemoveRow(TransientPulse.NumDataPoints)

                        ' Fills PulseYValues and sets NumPulsePoints; the loop below reads the
                        ' array from index 0.
                        TransientPulse.GetYDataIntoArray(1, PulseYValues, 1, 0, NumPulsePoints, True)

                        'repeat the transient data until the block is filled
                        Dim FilledPoints As Integer = 0
                        ' Repeats the table end to end until BlockSize values are written. For
                        ' example, a 5-point cycle in a 12-point block gives points 0 to 4, 0 to
                        ' 4, then 0 and 1.
                        While FilledPoints < BlockSize
                            For PulseIndex As Integer = 0 To NumPulsePoints - 1
                                PulseArray(FilledPoints) = PulseYValues(PulseIndex)
                                FilledPoints = FilledPoints + 1
                                If FilledPoints = BlockSize Then
                                    Exit For
                                End If
                            Next
                        End While

                    End If

                    ' forFRF is True here because the pulse array starts at index 0, unlike the
                    ' pressure array.
                    FFTData(PulseArray, BlockSize, SampleRate, PulseFrequencyList, PulseMagnitudeList, PulseComplexData, True, True)

                    'frequency response is the ratio of the pressure to the pulse
                    For PointIndex As Integer = 0 To BlockSize - 1
                        ' Divides bin by bin in complex form. The raw bins from FFTData carry no
                        ' scaling, so the stored value is the pressure response per unit of pulse
                        ' at that frequency.
                        Dim ResponseRatio As ComplexDouble = PressureComplexData(PointIndex) / PulseComplexData(PointIndex)
                        AddRowToFrequencyResponseDataTable(PipeNumbers(StationIndex), PipeSectionNumber, RowIndex, FrequencyList(PointIndex), ResponseRatio.Magnitude)
                        RowIndex = RowIndex + 1
                    Next

            End Select

            ' Only a PD-pump source records a resolution. It is the second frequency bin,
            ' SampleRate / BlockSize, taken from the first station processed; for example, 1000 Hz
            ' over 1000 points gives 1 Hz.
            If ComponentData.PFAParameters.PFAPulseSource = ComponentData.PFAPulseSourceEnum.PFAPulseSourcePDPump Then
                If FrequencyResolution = 0 Then FrequencyResolution = FrequencyList(1)
            End If

        Next StationIndex

        TransOutFile.CloseFile(False)

        ' If no stations were processed, FrequencyResolution is still 0 here, and 0 is shown.
        If ComponentData.PFAParameters.PFAPulseSource = ComponentData.PFAPulseSourceEnum.PFAPulseSourcePDPump Then

            ' Builds a scientific format with Digits significant figures. With 4 digits the
            ' pattern is 0.000E+00, and 1.25 Hz is shown as 1.250E+00.
            Dim NumberFormatToUse As String = "0." & New String("0"c, ComponentData.OutputData.Digits - 1) & "E+00"

            Dim formatedFrequencyResolution As String = FrequencyResolution.ToString(NumberFormatToUse)

            FORMMDI.PulsationMgrControl1.LBL_FreqRes.Text = "Frequency Resolution: " & formatedFrequencyResolution & " Hz"

            ' The panel and the parameters both keep the formatted string, not the number.
            ComponentData.PFAParameters.PFAGraphFrequencyResolution = formatedFrequencyResolution

        End If

    End Sub

    ''' <summary>
    ''' Reads each force set's history from the transient output file, converts it to ForceUnits,
    ''' and stores its peak-to-peak spectrum in the force table under the set's name. As with
    ''' pressures, the whole run forms one block, and point indices keep counting across sets.
    ''' </summary>
    Private Sub ProcessForceSetData(ByVal ForceSetIDs As List(Of Integer), _
                                    ByVal IncludeMomentum As Boolean, _
                                    ByVal IncludeFriction As Boolean, _
                                    ByVal ForceUnits As String)

        Dim counter As Integer
        Dim PointIndex As Integer = 0
        Dim BlockSize As Integer
        Dim SampleRate As Double
        Dim ForceValues() As Single
        Dim ForceSetStartIndex As Integer
        Dim ForceSetName As String

        BlockSize = ComponentData.TransientControl.TotalTimeSteps

        SampleRate = 1 / ComponentData.TransientControl.TimeStepSeconds

        TransOutFile.OpenFile(False, -1, False, False)

        For counter = 0 To ForceSetIDs.Count - 1

            Dim Freq As New List(Of Double)()
            Dim Mag As New List(Of Double)()
            Dim ForceComplexData(BlockSize - 1) As ComplexDouble

            ' Reads the set's history between the transient start and stop times into ForceValues,
            ' passing on the momentum and friction flags.
            TransOutFile.GetRangeForceValues(ForceSetStartIndex, _
                                             IncludeMomentum, _
                                             IncludeFriction, _
                                             ForceSetIDs(counter), _
                                             ForceValues, _
                                             ComponentData.TransientControl.StartTimeSeconds, _
                                             ComponentData.TransientControl.StopTimeSeconds, _
                                             False, _
                                             Nothing)

            ' Each sample is multiplied by Convert_From_lbf(ForceUnits). Index 0 is skipped
            ' because FFTData, called with forFRF False, reads from index 1.
            For forceIndex As Integer = 1 To ForceValues.Count - 1
                ForceValues(forceIndex) = ForceValues(forceIndex) * Units_Mod.Convert_From_lbf(ForceUnits)
            Next

            ' The raw complex bins are returned into ForceComplexData, but only the scaled
            ' magnitudes are stored.
            FFTData(ForceValues, BlockSize, SampleRate, Freq, Mag, ForceComplexData, False, True)

            ' The set's name is looked up from its ID and becomes part of every row's key.
            ForceSetName = ForceSetManager(ForceSetManager.GetForceSetIndexFromID(ForceSetIDs(counter))).ForceSetName

            For index As Integer = 0 To Freq.Count - 1
                AddRowToForceVsFrequencyTable(ForceSetName, PointIndex, Freq(index), Mag(index))
                PointIndex = PointIndex + 1
            Next

        Next

        TransOutFile.CloseFile(False)

    End Sub

    ''' <summary>
    ''' Look for errors in PFA Module analysis mode
    ''' </summary>
    ''' <returns>True if the PFA mode is 'None' or the data has no errors;
    ''' False if there are errors in the input data that could cause
    ''' problems in running a solver analysis</returns>
    Friend Function IsPFADefined() As Boolean

        'This function ONLY tests for problems in the data the 
        'user has entered in the PFA Module and ONLY for the 
        'PFA mode the user has selected

        Dim DataIsOK As Boolean = True

        ' A natural frequency evaluation on a read-only scenario is accepted without any checks.
        If ComponentData.PFAParameters.PulsationFrequencyAnalysisMode = GlobalDeclarations.pulsationFreqAnalysisModeEnum.NaturalFrequencyEvaluation AndAlso _
        ComponentData.ScenarioMgr.ActiveScenario.ReadOnlyScenarioFlag = ComponentData.SolverScenarioNameManager.ReadOnlyFlagEnum.ReadOnly Then
            Return True
        End If

        With ComponentData.PFAParameters

            ' Failures are collected in DataIsOK instead of being returned at once, so a single
            ' call checks every field of the selected mode.
            Select Case .PulsationFrequencyAnalysisMode

                Case GlobalDeclarations.pulsationFreqAnalysisModeEnum.None

                    Return True

                    'Natural Frequency Evaluation
                Case GlobalDeclarations.pulsationFreqAnalysisModeEnum.NaturalFrequencyEvaluation

                    '----------- Testing data in Basic pulse definition frame ------------ 
                    If JctIndexFromTag(.PFAPulseLocationTag) = 0 Then DataIsOK = False

                    'Testing Cutoff Frequency
                    If .PFACutoffFequencyType = ComponentData.pfacutofftypeEnum.pfacutofftypeUser Then
                        ' A user cutoff must be strictly positive.
                        If .PFACutoffFrequency <= 0 Then
                            DataIsOK = False
                        End If

                    ElseIf .PFACutoffFequencyType = ComponentData.pfacutofftypeEnum.pfacutofftypePDPump Then

                        ' A PD-pump cutoff needs at least one head, a speed of at least 1, and a
                        ' buffer from 0 to 100 percent. This is a tighter range than
                        ' EstimateCutoffFrequency itself enforces.
                        If .PFANumHeads_CutoffFreq < 1 Then
                            DataIsOK = False
                        End If

                        If .PFAPumpSpeed_CutoffFreq < 1 Then
                            DataIsOK = False
                        End If

                        If .PFAPumpSpeedBuffer < 0 Or _
                            .PFAPumpSpeedBuffer > 100 Then
                            DataIsOK = False
                        End If
                    End If

                    'Testing PD pump data
                    If .PFAPulseSource = ComponentData.PFAPulseSourceEnum.PFAPulseSourcePDPump Then

                        ' Each PD pump input needs recognised units and a positive value.
                        ' Clearance is the only one that may be zero.
                        If UnitsExist(.PFAPumpMinRPMUnits) = False Then DataIsOK = False
                        If .PFAPumpMinRPM <= 0 Then DataIsOK = False

                        If .PFAPumpNumHeads < 1 Then DataIsOK = False
                        If UnitsExist(.PFAPumpBoreUnits) = False Then DataIsOK = False
                        If .PFAPumpBore <= 0 Then DataIsOK = False

                        If UnitsExist(.PFAPumpStrokeUnits) = False Then DataIsOK = False
                        If .PFAPumpStroke <= 0 Then DataIsOK = False

                        If UnitsExist(.PFAPumpRodLengthUnits) = False Then DataIsOK = False
                        If .PFAPumpRodLength <= 0 Then DataIsOK = False

                        If UnitsExist(.PFAPumpClearanceUnits) = False Then DataIsOK = False
                        If .PFAPumpClearance < 0 Then DataIsOK = False

                        If UnitsExist(.PFAPumpSuctionPressUnits) = False Then DataIsOK = False
                        If .PFAPumpSuctionPress <= 0 Then DataIsOK = False

                        If UnitsExist(.PFAPumpDischargePressUnits) = False Then DataIsOK = False
                        If .PFAPumpDischargePress <= 0 Then DataIsOK = False

                    End If 'If PFAPulseSource = PFAPulseSourceEnum.PFAPulseSourcePDPump Then


                    'Must test for User-Specified Pulse Magnitude and Units if selected
                    If .PFAPulseMagnitudeType = ComponentData.PFAParamsStruct.PulseMagnitudeType.UserSpecified Then

                        If UnitsExist(.PFAPulseMagnitudeUnits) = False Then DataIsOK = False
                        If .PFAPulseMagnitudeValue <= 0 Then DataIsOK = False

                    End If 'If PFAPulseMagnitudeType = PulseMagnitudeType.UserSpecified

                    ' A start time of 0 is valid, because GeneratePulse moves it to the first time
                    ' step.
                    If UnitsExist(.PFAPulseStartTimeUnits) = False Then DataIsOK = False
                    If .PFAPulseStartTime < 0 Then DataIsOK = False

                Case GlobalDeclarations.pulsationFreqAnalysisModeEnum.SteadyStatePulsation

                    ' Steady-state pulsation checks PFAPumpSpeed and PFAPumpNumHeads, which are
                    ' also the inputs for its PD-pump cutoff below.
                    If .PFAPulseSource = ComponentData.PFAPulseSourceEnum.PFAPulseSourcePDPump Then

                        If .PFAPumpSpeed <= 0 Then
                            DataIsOK = False
                        End If
                        If .PFAPumpNumHeads < 1 Then DataIsOK = False

                    End If 'If PFAPulseSource = PFAPulseSourceEnum.PFAPulseSourcePDPump Then

                    If .PFACutoffFequencyType = ComponentData.pfacutofftypeEnum.pfacutofftypeUser Then
                        If .PFACutoffFrequency <= 0 Then
                            DataIsOK = False
                        End If

                    ElseIf .PFACutoffFequencyType = ComponentData.pfacutofftypeEnum.pfacutofftypePDPump Then
                        If .PFAPumpNumHeads < 1 Then DataIsOK = False
                        If .PFAPumpSpeed < 1 Then DataIsOK = False
                        If .PFAPumpSpeedBuffer < 0 Or .PFAPumpSpeedBuffer > 100 Then DataIsOK = False
                    End If 'If PFACutoffFequencyType = pfacutofftypeEnum.pfacutofftypeUser Then

                    'Testing pulsation steadying data
                    If .UsePulsationSteadying = True Then

                        ' Either-or needs only one positive tolerance; each of the other modes
                        ' needs every tolerance it names to be positive.
                        Select Case .AllowedMismatchAvgPressure_ToleranceType

                            Case ComponentData.PFAParamsStruct.ToleranceType.BothAbsoluteAndRelative
                                If .AllowedMismatchAvgPressure_Absolute <= 0 Then DataIsOK = False
                                If .AllowedMismatchAvgPressure_Relative <= 0 Then DataIsOK = False

                            Case ComponentData.PFAParamsStruct.ToleranceType.EitherAbsoluteOrRelative
                                If .AllowedMismatchAvgPressure_Absolute <= 0 And _
                                   .AllowedMismatchAvgPressure_Relative <= 0 Then
                                    DataIsOK = False
                                End If

                            Case ComponentData.PFAParamsStruct.ToleranceType.AbsoluteOnly
                                If .AllowedMismatchAvgPressure_Absolute <= 0 Then DataIsOK = False

                            Case ComponentData.PFAParamsStruct.ToleranceType.RelativeOnly
                                If .AllowedMismatchAvgPressure_Relative <= 0 Then DataIsOK = False

                        End Select

                        ' All three settling counts must be positive whenever pulsation steadying
                        ' is on.
                        If .MaximumSettlingBlocks <= 0 Then DataIsOK = False
                        If .RevolutionsOrStepsPerSettlingBlock <= 0 Then DataIsOK = False
                        If .SuccessiveSettlingBlocksRequired <= 0 Then DataIsOK = False

                    End If 'UsePulsationSteadying

            End Select 'PulsationFrequencyAnalysisMode

        End With


        Return DataIsOK

    End Function

    ''' <summary>
    ''' Checks whether the transient run can resolve the frequencies of interest
    ''' </summary>
    ''' <returns>Boolean indicating whether Summary Table processing can proceed</returns>
    Public Function RuntimePulsationSummaryCriteriaCheck() As Boolean

        Dim CutoffFrequency As Double
        Dim NumSections As Integer
        Dim MaxResolvedFreq As Double
        Dim SectionsNeeded As Integer
        Dim MinTimeNeeded As Single

        ' Only non-steady analyses can pass this check.
        If FORMMDI.AnalysisType = GlobalDeclarations.analysisTypeEnum.analysisTypeSteady Then Return False

        ' A minimum sample count of zero or less fails at once.
        If ComponentData.PFAParameters.MinNumFequencySamples <= 0 Then Return False

        Select Case ComponentData.PFAParameters.PFACutoffFequencyType

            Case ComponentData.pfacutofftypeEnum.pfacutofftypeUser
                CutoffFrequency = ComponentData.PFAParameters.PFACutoffFrequency

            Case ComponentData.pfacutofftypeEnum.pfacutofftypePDPump

                ' Read-only natural frequency scenarios take their speed from PFAScenarioRPM with
                ' PFAPumpNumHeads. All other cases use the heads and speed entered for the cutoff.
                If ComponentData.PFAParameters.PulsationFrequencyAnalysisMode = GlobalDeclarations.pulsationFreqAnalysisModeEnum.NaturalFrequencyEvaluation AndAlso _
                ComponentData.ScenarioMgr.ActiveScenario.ReadOnlyScenarioFlag = ComponentData.SolverScenarioNameManager.ReadOnlyFlagEnum.ReadOnly Then

                    CutoffFrequency = PFA_Mod.EstimateCutoffFrequency(ComponentData.PFAParameters.PFAPumpNumHeads, _
                                                                 ComponentData.PFAParameters.PFAScenarioRPM, _
                                                                 ComponentData.PFAParameters.PFAPumpSpeedBuffer)

                Else

                    CutoffFrequency = PFA_Mod.EstimateCutoffFrequency(ComponentData.PFAParameters.PFANumHeads_CutoffFreq, _
                                                             ComponentData.PFAParameters.PFAPumpSpeed_CutoffFreq, _
                                                             ComponentData.PFAParameters.PFAPumpSpeedBuffer)
                End If

                ' A -1 result from EstimateCutoffFrequency ends the check here.
                If CutoffFrequency <= 0 Then Return False

            Case Else
                'Catches every other possibility
                Return False

        End Select

        'the controlling pipe must have sections
        NumSections = PipeObj(ComponentData.SectioningData.ControllingPipeIndex).NSections
        If NumSections <= 0 Then Return False

        Dim TransientDuration As Single
        Dim SectioningTimeStep As Double = CDec(ComponentData.SectioningData.TimeStep)
        ' A zero or negative sectioning step fails before it can be used in the products and
        ' divisions below.
        If SectioningTimeStep <= 0 Then Return False

        'are there enough sections to resolve the cutoff frequency?
        SectionsNeeded = Convert.ToInt32(Math.Ceiling(CutoffFrequency * 2 * NumSections * SectioningTimeStep))
        ' NumSections is a whole number, so this passes exactly when CutoffFrequency <= 1 / (2 *
        ' SectioningTimeStep), whatever the section count. For example, a 0.001 s step allows
        ' cutoffs up to 500 Hz.
        If NumSections < SectionsNeeded Then Return False

        'is the transient long enough for the minimum number of frequency samples?
        MaxResolvedFreq = 1 / (2 * SectioningTimeStep)
        TransientDuration = ComponentData.TransientControl.StopTimeSeconds - ComponentData.TransientControl.StartTimeSeconds
        ' The minimum duration is the sample count divided by the top resolvable frequency. For
        ' example, a step of 0.001 s gives 500 Hz, so 100 samples need 0.2 s of transient.
        MinTimeNeeded = ComponentData.PFAParameters.MinNumFequencySamples / MaxResolvedFreq

        If TransientDuration < MinTimeNeeded Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Check to see if data is consistent in PFA Module and make sure nothing has changed
    ''' in model data since the pulse was applied.
    ''' </summary>
    ''' <returns>True if the data is OK; false if there is an error</returns>
    Friend Function CheckPFADataIsConsistent() As Boolean

        Dim Errorcol As New List(Of String)
        Dim JctLabel As String
        Dim PulseLocation As JunctionCommon


        ' Undefined data is reported as a single error, and the junction checks are skipped.
        If IsPFADefined() = False Then
            Errorcol.Add("The PFA data is not defined.")

        Else

            ' Only natural frequency evaluations on writable scenarios go on to the junction
            ' checks.
            If ComponentData.PFAParameters.PulsationFrequencyAnalysisMode <> GlobalDeclarations.pulsationFreqAnalysisModeEnum.NaturalFrequencyEvaluation Then
                Return True
            End If

            If ComponentData.ScenarioMgr.ActiveScenario.ReadOnlyScenarioFlag = ComponentData.SolverScenarioNameManager.ReadOnlyFlagEnum.ReadOnly Then
                Return True
            End If

            ' Refreshes the stored steady flow and pulse units from the junction before the
            ' comparisons below.
            GetPulseDataFromJunction(ComponentData.PFAParameters)

            ' The comparison is made in seconds: the start time is converted from its own units
            ' and compared with the stop time.
            If ComponentData.PFAParameters.PFAPulseStartTime * Units_Mod.Convert_To_seconds(ComponentData.PFAParameters.PFAPulseStartTimeUnits) > ComponentData.TransientControl.StopTimeSeconds Then
                Errorcol.Add("The pulse start time is past the end time of the model.")
            End If


            PulseLocation = Nothing
            JctLabel = "None"
            ' A lookup that throws is caught and reported. JctLabel then stays "None", and the
            ' junction checks are skipped.
            Try

                PulseLocation = JctObj(JctIndexFromTag(ComponentData.PFAParameters.PFAPulseLocationTag))
                JctLabel = PulseLocation.NumberAndName(True, 1, False)

            Catch ex As Exception
                Errorcol.Add("The junction to apply the pulse to is not defined.")
            End Try


            If PulseLocation IsNot Nothing AndAlso JctLabel <> "None" Then

                With PulseLocation
                    Select Case .JctType
                        Case ComponentData.JunctionTypeEnum.jctPump

                            If .JPump.IsFixedFlowPump Then

                                If .JPump.DesignFlowHead <> mvarInitialSteadyStateFlow Or .JPump.DesignFlowHeadUnits <> ComponentData.PFAParameters.PFAPulseMagnitudeUnits Then
                                    Errorcol.Add("The pump (" & JctLabel & ") where the pulse is applied has a different steady-state flow than when first set up for the PFA Module.")
                                End If
                                ' A pulse from GeneratePulse has base-flow rows before and after
                                ' its two pulse rows, and fewer than four rows cannot hold that
                                ' shape.
                                If .JPump.TransientData(0).NumDataPoints < 4 Then
                                    Errorcol.Add("The transient data on pump (" & JctLabel & ") is no longer a valid pulse.")
                                    Errorcol.Add("Please go to the Pulsation Frequency Analysis panel in Analysis Setup and click OK to re-apply the pulse.")
                                Else
                                    Dim BeginningFlow As Single
                                    Dim FinalFlow As Single

                                    ' Rows are one-based. Both the first row and the row before
                                    ' the last must equal the stored steady flow. For example, a
                                    ' base of 50 with pulse rows 5 and 6 out of 10 passes, while a
                                    ' table that still starts at an older base of 40 fails.
                                    BeginningFlow = .JPump.TransientData(0).YValue(1, 1)
                                    FinalFlow = .JPump.TransientData(0).YValue(.JPump.TransientData(0).NumDataPoints - 1, 1)

                                    If BeginningFlow <> FinalFlow Or BeginningFlow <> mvarInitialSteadyStateFlow Then
                                        Errorcol.Add("The transient data on pump (" & JctLabel & ") is no longer a valid pulse.")
                                        Errorcol.Add("Please go to the Pulsation Frequency Analysis panel in Analysis Setup and click OK to re-apply the pulse.")
                                    End If
                                End If

                            Else
                                Errorcol.Add("The pump (" & JctLabel & ") where the pulse is applied is no longer set to a fixed-flow pump, which is required by the PFA Module.")
                            End If

                        Case ComponentData.JunctionTypeEnum.jctFlowKnown

                            With .JFlowKnown
                                Select Case .FlowType

                                    Case ComponentData.AssignedFlowTypeEnum.FlowVolumeRate, ComponentData.AssignedFlowTypeEnum.FlowMassRate

                                        If .Flow <> mvarInitialSteadyStateFlow Or .FlowUnits <> ComponentData.PFAParameters.PFAPulseMagnitudeUnits Then
                                            Errorcol.Add("The assigned flow (" & JctLabel & ") where the pulse is applied has a different steady-state flow than when first set up for the PFA Module.")
                                        End If
                                        ' The same row-count and shape checks as for fixed-flow
                                        ' pumps.
                                        If .TransientData(0).NumDataPoints < 4 Then
                                            Errorcol.Add("The transient data on assigned flow (" & JctLabel & ") is no longer a valid pulse.")
                                            Errorcol.Add("Please go to the Pulsation Frequency Analysis panel in Analysis Setup and click OK to re-apply the pulse.")
                                        Else
                                            Dim BeginningFlow As Single
                                            Dim FinalFlow As Single

                                            BeginningFlow = .TransientData(0).YValue(1, 1)
                                            FinalFlow = .TransientData(0).YValue(.TransientData(0).NumDataPoints - 1, 1)

                                            If BeginningFlow <> FinalFlow Or BeginningFlow <> mvarInitialSteadyStateFlow Then
                                                Errorcol.Add("The transient data on assigned flow (" & JctLabel & ") is no longer a valid pulse.")
                                                Errorcol.Add("Please go to the Pulsation Frequency Analysis panel in Analysis Setup and click OK to re-apply the pulse.")
                                            End If
                                        End If

                                    ' Assigned flows of any type other than volume or mass rate
                                    ' cannot carry the pulse.
                                    Case Else
                                        Errorcol.Add("The junction (" & JctLabel & ") where the pulse is applied is no longer set to a fixed-flow pump or an assigned flow, which is required by the PFA Module.")
                                End Select

                            End With

                    End Select
                End With

            End If

        End If 'If IsPFADefined = False Then

        ' All collected errors are shown together in one modal list before the function returns
        ' False.
        If Errorcol.Count > 0 Then
            Dim Frm As New General_Info_Form
            With Frm
                .HideHelp()
                .Text = "Errors With PFA Data"
                .LBL_Header.Text = "Data Errors:"

                .ShowDataWithList(0, 0, Errorcol, True, True)
            End With
            Frm.StartPosition = FormStartPosition.CenterParent
            Frm.ShowDialog(FORMWorkspace)

            Return False

        Else
            Return True

        End If

    End Function

    ''' <summary>
    ''' Shows the frequency panel
    ''' </summary>
    ''' <remarks>Logic: If there is output, 
    ''' AND if the run is a transient run,
    ''' AND if PFAMode is not SteadyStatePulsation,
    ''' THEN show the frequency panel
    ''' </remarks>
    Friend Sub ShowFreqSelectPanel()

        ' Without output there is nothing to show.
        If ComponentData.OutputData.IsThereOutput = 0 Then Exit Sub

        ' Scenarios flagged 1 and steady-state pulsation runs never show the panel.
        If ComponentData.ScenarioMgr.ActiveScenario.ScenarioTypeFlag = 1 Then Exit Sub

        If ComponentData.PFAParameters.PulsationFrequencyAnalysisMode = GlobalDeclarations.pulsationFreqAnalysisModeEnum.SteadyStatePulsation Then
            Exit Sub
        End If

        ' Refreshes the pulse data from the junction before the panel appears.
        GetPulseDataFromJunction(ComponentData.PFAParameters)

        ' Controls on the floating form mean the panel has been moved there, so only that form is
        ' shown. Otherwise the docked panel and its splitter are shown in the main window.
        If frmPFAFloat.Controls.Count > 0 Then
            'external form already made floating

            frmPFAFloat.Visible = True

        Else
            'in the main MDI

            With FORMMDI

                .PulsationMgrControl1.Visible = True
            End With

            With FORMMDIControls

                .MdiControlsGraph1.pnlPFA.Visible = True
                .MdiControlsGraph1.Splitter2.Visible = True

                ' In the docked layout, the top tabs take a quarter of the graph control's height
                ' and the panel takes a third.
                .MdiControlsGraph1.TabTop.Height = CInt(.MdiControlsGraph1.Height / 4)
                .MdiControlsGraph1.pnlPFA.Height = CInt(.MdiControlsGraph1.Height / 3)
            End With

        End If

    End Sub

    ''' <summary>
    ''' Hides the frequency panel
    ''' </summary>
    Friend Sub HideFreqSelectPanel()

        ' Uses the same floating-or-docked test as ShowFreqSelectPanel. Hiding leaves the docked
        ' heights as they were.
        If frmPFAFloat.Controls.Count > 0 Then
            'external form already made floating

            frmPFAFloat.Visible = False

        Else

            With FORMMDI

                .PulsationMgrControl1.Visible = False
            End With

            With FORMMDIControls

                .MdiControlsGraph1.pnlPFA.Visible = False
                .MdiControlsGraph1.Splitter2.Visible = False

            End With

        End If

    End Sub

    ''' <summary>
    ''' Finds ALL possible locations at which a PFA pulse can be applied:
    ''' flow-known junctions and fixed-flow pumps.
    ''' </summary>
    ''' <returns>Returns a list of all possible locations, sorted by junction number.
    ''' The integer key is the junction ARRAY index. The string value is the number and name.</returns>
    Friend Function GetListOfPossiblePulseLocations() As Dictionary(Of Integer, String)

        Dim ArrayIndexIntSorted() As Integer
        Dim ArrayIndexCount As Integer
        Dim ArrayNumberSorted() As Integer
        Dim JctIndex As Integer
        Dim ReturnedList As New Dictionary(Of Integer, String)

        ' Both arrays are used from index 1, so MaxJctIndex + 1 slots cover every junction; slot 0
        ' stays unused.
        ReDim ArrayIndexIntSorted(MaxJctIndex)
        ReDim ArrayNumberSorted(MaxJctIndex)

        ArrayIndexCount = 0

        For JctIndex = 1 To MaxJctIndex

            ' Every assigned-flow junction qualifies whatever its flow type, while pumps qualify
            ' only as the LP or HP mass-flow types.
            Select Case JctObj(JctIndex).JctType

                Case ComponentData.JunctionTypeEnum.jctFlowKnown
                    ArrayIndexCount += 1
                    ArrayIndexIntSorted(ArrayIndexCount) = JctIndex
                    ArrayNumberSorted(ArrayIndexCount) = JctObj(JctIndex).Number

                Case ComponentData.JunctionTypeEnum.jctPump

                    If JctObj(JctIndex).JPump.PumpType = ComponentData.FixedFlowPumpTypeEnum.LPMassFlowPump OrElse _
                    JctObj(JctIndex).JPump.PumpType = ComponentData.FixedFlowPumpTypeEnum.HPMassFlowPump Then
                        ArrayIndexCount += 1
                        ArrayIndexIntSorted(ArrayIndexCount) = JctIndex
                        ArrayNumberSorted(ArrayIndexCount) = JctObj(JctIndex).Number

                    End If

            End Select

        Next 'loop through all junctions to look for locations to apply a square pulse to

        ' Sorts the junction numbers over entries 1 to ArrayIndexCount and carries the array
        ' indices along, so the list below is built in number order.
        CommonSort.Sort_Integer_Array_With_IntegerData(ArrayNumberSorted, ArrayIndexIntSorted, ArrayIndexCount, False)


        For JctIndex = 1 To ArrayIndexCount

            ' Keys are junction array indices and values are the labels, added one by one in
            ' number order.
            ReturnedList.Add(ArrayIndexIntSorted(JctIndex), JctObj(ArrayIndexIntSorted(JctIndex)).NumberAndName(True, 1, False))

        Next 'next junction

        Return ReturnedList

    End Function

    ''' <summary>
    ''' Returns the reciprocating compressors in the model
    ''' </summary>
    ''' <returns>List of junction numbers and names</returns>
    Friend Function GetListOfReciprocatingCompressors() As SortedList(Of Integer, String)

        ' Keyed on junction number, so entries come out in ascending number order. Two junctions
        ' with the same number would make Add throw.
        Dim ReturnedList As New SortedList(Of Integer, String)
        Dim AppNumberString As String = ""

        ' Which junctions count depends on what GetAppNumber returns. For 9, PD-category pumps
        ' with either of two flowrate types are listed; for 20, pumps of the reciprocating type;
        ' for any other value, the list stays empty.
        If Common_Mod.GetAppNumber(AppNumberString) = 9 Then

            'Look for reciprocating compressors
            For Index As Integer = 1 To MaxJctIndex

                With JctObj(Index)

                    If .JctType = ComponentData.JunctionTypeEnum.jctPump AndAlso _
                        .JPump.PumpCategory = ComponentData.PumpCategoryEnum.PumpCategoryPD AndAlso _
                        (.JPump.PD_FlowrateType = ComponentData.PDCompressorFlowrateType.PDCompressorSpecMMSDF_SolveHPPLV OrElse _
                        .JPump.PD_FlowrateType = ComponentData.PDCompressorFlowrateType.PDCompressorSpecMSSDFLPPLV) Then

                        ReturnedList.Add(.Number, .NumberAndName(True, 1, False))

                    End If

                End With
            Next

        Else

            AppNumberString = ""

            If Common_Mod.GetAppNumber(AppNumberString) = 20 Then

                'Look for reciprocating compressors
                For Index As Integer = 1 To MaxJctIndex

                    With JctObj(Index)

                        If .JctType = ComponentData.JunctionTypeEnum.jctPump AndAlso _
                            .JPump.PumpType = ComponentData.FixedFlowPumpTypeEnum.ReciprocatingCmp Then

                            ReturnedList.Add(.Number, .NumberAndName(True, 1, False))

                        End If

                    End With
                Next

            End If

        End If

        Return ReturnedList

    End Function

    ''' <summary>
    ''' Builds one cycle of the reciprocating pump's flow from the PFA pump data
    ''' and stores it as the transient data of the pulse junction.
    ''' </summary>
    ''' <param name="RPM">Pump speed, in revs-per-minute</param>
    Friend Sub CalcReciprocatingPumpForcingFunction(ByVal RPM As Single)

        Dim Time_Sec As Double
        Dim CycleArrayNumRows As Integer
        Dim CycleArrayIndex As Integer
        Dim CycleArrayTimeValue As Double
        Dim ValveTiming_CrankAngle As Double
        Dim CompressorPistonFullStrokeLengthFeet As Double
        Dim CompressorPistonRodLengthFeet As Double
        Dim CompressorPistonHalfStrokeLengthFeet As Double
        Dim CompressorPistonBoreFeet As Double
        Dim CompressorClearanceLengthInches As Double
        Dim CompressorFluidSystemArrayIndex As Integer
        Dim PipeIndex As Integer
        Dim SuctionPressurePSIa As Double
        Dim DischargePressurePSIa As Double
        Dim PumpInletDensity As Double
        Dim PumpInletBulkModulus As Double
        Dim IsSuctionSide As Boolean
        Dim SuctionOpeningAngle As Double
        Dim SuctionClosingAngle As Double
        Dim DischargeOpeningAngle As Double
        Dim DischargeClosingAngle As Double
        Dim PumpFlowrateHistoryArray_ft3_per_sec() As Double
        Dim FlowConversionFactor As Double
        Dim ArrayRowIndex As Integer
        Dim TempDataSet As New RawDataSet

        ' At least one head is needed, since the head count also sets the cycle's row count below.
        If ComponentData.PFAParameters.PFAPumpNumHeads <= 0 Then Exit Sub

        'Pressures have to be absolute here
        SuctionPressurePSIa = Units_Mod.ConvertPressure(ComponentData.PFAParameters.PFAPumpSuctionPress, _
            ComponentData.PFAParameters.PFAPumpSuctionPressUnits, _
            "psia", -1)
        DischargePressurePSIa = Units_Mod.ConvertPressure(ComponentData.PFAParameters.PFAPumpDischargePress, _
            ComponentData.PFAParameters.PFAPumpDischargePressUnits, _
            "psia", -1)

        ' The pulse location both supplies the fluid properties and receives the computed cycle.
        CompressorFluidSystemArrayIndex = JctIndexFromTag(ComponentData.PFAParameters.PFAPulseLocationTag)

        With JctObj(CompressorFluidSystemArrayIndex)

            Select Case .JctType

                Case ComponentData.JunctionTypeEnum.jctFlowKnown

                    ' A positive signed index on the first connected pipe marks the suction side,
                    ' and a negative one marks the discharge side.
                    If .PipeIndexSigned(1) > 0 Then
                        IsSuctionSide = True
                        PipeIndex = .PipeIndex(1)
                    ElseIf .PipeIndexSigned(1) < 0 Then
                        IsSuctionSide = False
                        PipeIndex = .PipeIndex(1)
                    End If

                    PumpInletDensity = PipeObj(PipeIndex).rho
                    PumpInletBulkModulus = PipeObj(PipeIndex).bulkMod

                    With .JFlowKnown

                        ' Volume-rate flows are converted from ft3/sec. Mass-rate flows use the
                        ' lbm/sec conversion multiplied by the pipe density, so the volume flow
                        ' computed below is stored as a mass rate.
                        If .FlowType = ComponentData.AssignedFlowTypeEnum.FlowVolumeRate Then
                            FlowConversionFactor = Units_Mod.GetConversionFactor(Units_Mod.UnitClassEnum.VolumeRateClass, _
                                "ft3/sec", _
                                .FlowUnits)
                        Else
                            FlowConversionFactor = PumpInletDensity * _
                                        Units_Mod.GetConversionFactor(Units_Mod.UnitClassEnum.MassRateClass, _
                                        "lbm/sec", _
                                        .FlowUnits)
                        End If

                    End With

                Case ComponentData.JunctionTypeEnum.jctPump

                    ' A pump is always treated from the discharge side and takes its fluid
                    ' properties from its downstream pipe.
                    IsSuctionSide = False
                    PipeIndex = .GetDownstreamPipeIndex
                    PumpInletDensity = PipeObj(PipeIndex).rho
                    PumpInletBulkModulus = PipeObj(PipeIndex).bulkMod

                    With .JPump

                        If .PumpType = ComponentData.FixedFlowPumpTypeEnum.LPMassFlowPump Then

                            FlowConversionFactor = Units_Mod.GetConversionFactor(Units_Mod.UnitClassEnum.VolumeRateClass, _
                                "ft3/sec", _
                                .DesignFlowHeadUnits)

                        ElseIf .PumpType = ComponentData.FixedFlowPumpTypeEnum.HPMassFlowPump Then

                            FlowConversionFactor = PumpInletDensity * _
                                Units_Mod.GetConversionFactor(Units_Mod.UnitClassEnum.MassRateClass, _
                                    "lbm/sec", _
                                    .DesignFlowHeadUnits)
                        Else
                            ' Pumps other than the LP and HP mass-flow types, and junctions of any
                            ' other type, get no cycle.
                            Exit Sub

                        End If

                    End With

                Case Else
                    Exit Sub
            End Select

        End With

        ' Stroke, rod and bore lengths are converted to feet, while the clearance below is
        ' converted to inches.
        CompressorPistonFullStrokeLengthFeet = ComponentData.PFAParameters.PFAPumpStroke * Units_Mod.Convert_To_Feet(ComponentData.PFAParameters.PFAPumpStrokeUnits)
        CompressorPistonHalfStrokeLengthFeet = 0.5 * CompressorPistonFullStrokeLengthFeet
        CompressorPistonRodLengthFeet = ComponentData.PFAParameters.PFAPumpRodLength * Units_Mod.Convert_To_Feet(ComponentData.PFAParameters.PFAPumpRodLengthUnits)
        CompressorPistonBoreFeet = ComponentData.PFAParameters.PFAPumpBore * Units_Mod.Convert_To_Feet(ComponentData.PFAParameters.PFAPumpBoreUnits)
        ' The pulsation panel gives the clearance as a percentage of the stroke.
        If ComponentData.PFAParameters.PFAPumpClearanceUnits = "Percent" Then
            ' Example: a 6 inch stroke (0.5 ft) with 10 percent clearance gives 0.1 * 0.5 * 12 =
            ' 0.6 inches.
            CompressorClearanceLengthInches = ComponentData.PFAParameters.PFAPumpClearance / 100 * CompressorPistonFullStrokeLengthFeet * 12
        Else
            CompressorClearanceLengthInches = ComponentData.PFAParameters.PFAPumpClearance * Units_Mod.Convert_To_Feet(ComponentData.PFAParameters.PFAPumpClearanceUnits) * 12
        End If

        ' The four valve opening and closing crank angles come back by reference and feed every
        ' flow evaluation below. The pressure rise passed in is discharge minus suction in psi.
        Pump_Mod.EstimateValveTimingCrankAngles(CSng(CompressorPistonFullStrokeLengthFeet), _
                                       CSng(CompressorPistonHalfStrokeLengthFeet), _
                                       CSng(CompressorPistonRodLengthFeet), _
                                       CSng(DischargePressurePSIa - SuctionPressurePSIa), _
                                       CSng(CompressorClearanceLengthInches), _
                                       CSng(PumpInletDensity), _
                                       CSng(PumpInletBulkModulus), _
                                       IsSuctionSide, _
                                       SuctionOpeningAngle, _
                                       SuctionClosingAngle, _
                                       DischargeOpeningAngle, _
                                       DischargeClosingAngle)

        'one revolution
        Time_Sec = 60 / RPM
        ' The row count is a multiple of 2 * heads and is always fine enough that one revolution
        ' divided by it is less than the time step. For example, 300 rpm gives 0.2 s; with 3 heads
        ' and a 0.001 s step, 0.2 / 0.006 = 33.3, Int gives 33, plus 1 gives 34, so there are 2 *
        ' 3 * 34 = 204 intervals of about 0.00098 s.
        CycleArrayNumRows = CInt(2 * ComponentData.PFAParameters.PFAPumpNumHeads * (1.0 + Int(Time_Sec / (2 * ComponentData.PFAParameters.PFAPumpNumHeads * ComponentData.TransientControl.TimeStepSeconds))))


        ' The history holds CycleArrayNumRows + 1 points, from 0 to 360 degrees inclusive.
        ReDim PumpFlowrateHistoryArray_ft3_per_sec(CycleArrayNumRows)

        TempDataSet.ReDimNumRows(CycleArrayNumRows + 1, False, False)

        For CycleArrayIndex = 0 To CycleArrayNumRows
            ' Crank angles are evenly spaced; with 204 intervals, each step is about 1.76 degrees.
            ValveTiming_CrankAngle = CycleArrayIndex * (360.0 / CycleArrayNumRows)
            PumpFlowrateHistoryArray_ft3_per_sec(CycleArrayIndex) = Pump_Mod.GetMulticylinderVolumetricFlow_Liquid(Pump.cylinderArrangement.Radial, _
                ComponentData.PFAParameters.PFAPumpNumHeads, _
                False, _
                RPM, _
                ValveTiming_CrankAngle, _
                CompressorPistonBoreFeet, _
                CSng(CompressorPistonHalfStrokeLengthFeet), _
                CSng(CompressorPistonRodLengthFeet), _
                IsSuctionSide, _
                SuctionOpeningAngle, _
                SuctionClosingAngle, _
                DischargeOpeningAngle, _
                DischargeClosingAngle, _
                0, 180, 180, 360, 0)


            ' Values under 1e-6 ft3/sec, including any negative result, are set to 0.
            If PumpFlowrateHistoryArray_ft3_per_sec(CycleArrayIndex) < 0.000001 Then
                PumpFlowrateHistoryArray_ft3_per_sec(CycleArrayIndex) = 0
            End If

            ' A zero first point becomes 1e-5. That first value later becomes the junction's
            ' steady flow, which therefore stays positive.
            If CycleArrayIndex = 0 AndAlso PumpFlowrateHistoryArray_ft3_per_sec(CycleArrayIndex) = 0 Then
                PumpFlowrateHistoryArray_ft3_per_sec(CycleArrayIndex) = 0.00001
            End If

            ' Time runs from 0 to one full revolution in the same even steps as the angle.
            CycleArrayTimeValue = CycleArrayIndex * (Time_Sec / CycleArrayNumRows)
            ' Values are stored already converted to the junction's flow units by
            ' FlowConversionFactor.
            TempDataSet.AddXYData(CycleArrayTimeValue, _
                                  PumpFlowrateHistoryArray_ft3_per_sec(CycleArrayIndex) * FlowConversionFactor, 1, CycleArrayIndex + 1, True)

        Next


        'force the junction to have transient data
        With JctObj(CompressorFluidSystemArrayIndex)

            Select Case .JctType

                Case ComponentData.JunctionTypeEnum.jctFlowKnown

                    ' Slot 0 of the junction's transient data is resized and then overwritten row
                    ' by row from the temporary set.
                    .JFlowKnown.TransientData(0).ReDimNumRows(CycleArrayNumRows + 1, False, False)

                    For ArrayRowIndex = 1 To TempDataSet.NumDataPoints

                        .JFlowKnown.TransientData(0).AddXYData(TempDataSet.XValue(ArrayRowIndex), _
                            TempDataSet.YValue(ArrayRowIndex, 1), 1, ArrayRowIndex, True)
                    Next

                    ' The steady flow is set to the cycle's first value, so the steady state and
                    ' the start of the transient agree.
                    .JFlowKnown.Flow = .JFlowKnown.TransientData(0).YValue(1, 1)


                Case ComponentData.JunctionTypeEnum.jctPump

                    .JPump.TransientData(0).ReDimNumRows(CycleArrayNumRows + 1, False, False)

                    For ArrayRowIndex = 1 To TempDataSet.NumDataPoints

                        .JPump.TransientData(0).AddXYData(TempDataSet.XValue(ArrayRowIndex), _
                            TempDataSet.YValue(ArrayRowIndex, 1), 1, ArrayRowIndex, True)
                    Next

                    ' For the pump, the design flow takes the cycle's first value in the same way.
                    .JPump.DesignFlowHead = .JPump.TransientData(0).YValue(1, 1)

            End Select

        End With

    End Sub

    ''' <summary>
    ''' Return the first array index at which the array reaches a value
    ''' </summary>
    ''' <param name="LocalArray">Array to look at</param>
    ''' <param name="NumPoints">Last index to look at</param>
    ''' <param name="ValueToCheck">Value to look for in array.</param>
    ''' <param name="StartIndex">Index to start looking at. If nothing is found
    ''' from there to the end, the array is searched from index 0 to StartIndex.</param>
    ''' <param name="TolOnValue">Tolerance on the value</param>
    ''' <returns>Array index, or 0 if not found</returns>
    Private Function GetArrayIndexForPoint(ByRef LocalArray() As Single, _
                                    ByRef NumPoints As Integer, _
                                    ByRef ValueToCheck As Single, _
                                    Optional ByRef StartIndex As Integer = 0, _
                                    Optional ByVal TolOnValue As Single = 0) As Integer

        Dim TXrow As Integer

        ' Returns the first index from StartIndex to NumPoints whose value reaches ValueToCheck
        ' minus the tolerance. For example, values 1, 3, 5 and 7 with a target of 4 from index 0
        ' return 2.
        For TXrow = StartIndex To NumPoints
            If LocalArray(TXrow) >= ValueToCheck - TolOnValue Then
                Return TXrow
            End If
        Next

        'if the first check fails, try the start of the array
        If StartIndex > 1 Then

            ' Searches from the start only when StartIndex is above 1. When nothing matches, the
            ' function ends with the Integer default, 0.
            For TXrow = 0 To StartIndex
                If LocalArray(TXrow) >= ValueToCheck - TolOnValue Then
                    Return TXrow
                End If
            Next

        End If

    End Function

    ''' <summary>
    ''' Checks the pulsation amplitudes at every pipe station against the API 674
    ''' limit curve and the pressures against the vapor pressure margin, and
    ''' reports the results as messages.
    ''' </summary>
    Friend Sub CheckAPI674()

        Dim PipeIndex As Integer
        Dim PipeSectionIndex As Integer
        Dim StationMinPressure As Single
        Dim MinPressureNeeded As Single
        Dim NumPtsMinPressure As Integer
        Dim PipeIndexAtPressureBelowMinNeeded As Integer
        Dim PipeSectionIndexAtPressureBelowMinNeeded As Integer
        Dim PressureBelowMinNeededAtPipe As Single
        Dim ConvertedPressureMinDiff As Single
        Dim ConvertedPressureMinDiff_String As String
        Dim CompressorSpeedRevsPerSec As Single
        Dim PressConstBetaOneOverSix As Single
        Dim AmplitudeLimit As Single
        Dim NumViolations As Integer
        Dim PressureArray() As Single
        Dim PercentOfLimit As Single
        Dim MaxPercentOfLimitInPipe As Single
        Dim NewViolation As maxAPIViolationForPipeSection
        Dim violationList As New List(Of maxAPIViolationForPipeSection)
        Dim ListLength As Integer
        Dim MsgDataList As New List(Of String)

        ' Needs the in-memory static pressures from the transient solver; if none are stored, the
        ' check adds no messages.
        If SolverTransient_Mod.StaticPressureOfAllSectionsAcrossAllTime.Count = 0 Then Return

        TransOutFile.OpenFile(False, -1, False, False)
        ' If the output file cannot be opened, no messages are added.
        If TransOutFile.FileIsOpen = False Then Exit Sub

        NumPtsMinPressure = 0
        PipeIndexAtPressureBelowMinNeeded = 0
        NumViolations = 0

        For PipeIndex = 1 To MaxPipeIndex

            'minimum pressure is 10% above the vapor pressure
            MinPressureNeeded = CSng(1.1 * PipeObj(PipeIndex).vp(1))

            ' Steady-state pulsation uses the pump speed and other modes use PFAScenarioRPM, both
            ' converted to revolutions per second.
            If ComponentData.PFAParameters.PulsationFrequencyAnalysisMode = GlobalDeclarations.pulsationFreqAnalysisModeEnum.SteadyStatePulsation Then
                CompressorSpeedRevsPerSec = ComponentData.PFAParameters.PFAPumpSpeed / 60
            Else
                CompressorSpeedRevsPerSec = ComponentData.PFAParameters.PFAScenarioRPM / 60
            End If

            ' This is the speed-and-diameter part of the limit: 100 over the square root of the
            ' inside diameter in inches times revolutions per second. For example, a 6 inch bore
            ' at 5 rev/s gives 100 / sqrt(30) = 18.26.
            PressConstBetaOneOverSix = CSng(100 / Sqrt(PipeObj(PipeIndex).IDFeet(GlobalDeclarations.diaChangeEnum.diaSolverReduced) * 12 * CompressorSpeedRevsPerSec))

            ' Starts far below any real percentage, so the first bin checked replaces it. A pipe
            ' with no bins below the cutoff keeps this value.
            MaxPercentOfLimitInPipe = -9.0E+29

            ' Stations run from 0 to NSections inclusive, so both pipe ends are checked.
            For PipeSectionIndex = 0 To PipeObj(PipeIndex).NSections

                StationMinPressure = 1.0E+30

                ' Index 0 stays 0 and the history fills indices 1 to TotalTimeSteps, which is
                ' where FFTData starts reading.
                ReDim PressureArray(ComponentData.TransientControl.TotalTimeSteps)

                For counter As Integer = 1 To ComponentData.TransientControl.TotalTimeSteps

                    ' The stored array is indexed by time step, then by zero-based pipe index,
                    ' then by section.
                    PressureArray(counter) = SolverTransient_Mod.StaticPressureOfAllSectionsAcrossAllTime(counter - 1)(PipeIndex - 1)(PipeSectionIndex)

                    If PressureArray(counter) < StationMinPressure Then
                        StationMinPressure = PressureArray(counter)
                    End If

                Next

                If StationMinPressure < MinPressureNeeded Then

                    NumPtsMinPressure += 1

                    ' Keeps only the single lowest station across all pipes, while the count
                    ' includes every station below the margin.
                    If NumPtsMinPressure = 1 Or StationMinPressure < PressureBelowMinNeededAtPipe Then

                        PipeIndexAtPressureBelowMinNeeded = PipeIndex
                        PipeSectionIndexAtPressureBelowMinNeeded = PipeSectionIndex
                        PressureBelowMinNeededAtPipe = StationMinPressure

                    End If

                End If

                Dim Freq As New List(Of Double)
                Dim Magn As New List(Of Double)

                ' No complex output is needed here, and the magnitudes are peak-to-peak.
                FFTData(PressureArray, ComponentData.TransientControl.TotalTimeSteps, 1 / ComponentData.TransientControl.TimeStepSeconds, Freq, Magn, Nothing, False, True)

                NewViolation = New maxAPIViolationForPipeSection(PipeIndex, PipeSectionIndex)

                ' Starts at bin 1 to skip 0 Hz and stops at the first bin at or above the cutoff,
                ' since frequency rises with the index.
                For FreqIndex As Integer = 1 To Freq.Count - 1

                    If Freq(FreqIndex) >= ComponentData.PFAParameters.PFACutoffFrequency Then
                        Exit For
                    End If

                    ' The limit falls with the square root of frequency over running speed.
                    ' Continuing the 18.26 example, 15 Hz at 5 rev/s gives a ratio of 3 and a
                    ' limit of 18.26 / 1.732 = 10.54, so a peak-to-peak magnitude of 12.65 is 120
                    ' percent.
                    AmplitudeLimit = CSng(PressConstBetaOneOverSix / Sqrt(Freq(FreqIndex) / CompressorSpeedRevsPerSec))
                    PercentOfLimit = CSng(Magn(FreqIndex) / AmplitudeLimit * 100)

                    If PercentOfLimit > MaxPercentOfLimitInPipe Then MaxPercentOfLimitInPipe = PercentOfLimit

                    ' Above 100 percent the station is marked as violating and keeps only its
                    ' worst bin. Because maxPercentOfLimit starts at 0, the first violating bin is
                    ' always recorded.
                    If PercentOfLimit > 100 Then
                        NewViolation.violatedAPILimitation = True
                        If PercentOfLimit > NewViolation.maxPercentOfLimit Then
                            NewViolation.UpdateMaxViolationData(CSng(Freq(FreqIndex)), CSng(Magn(FreqIndex)), AmplitudeLimit, PercentOfLimit)
                        End If
                    End If

                Next

                ' A station counts once, however many of its bins exceed the limit.
                If NewViolation.violatedAPILimitation Then
                    NumViolations += 1
                    violationList.Add(NewViolation)
                End If

            Next 'PipeSectionIndex

            ' The pipe keeps its worst percentage over all its stations and checked bins, whether
            ' or not any of them violate.
            PipeObj(PipeIndex).PFAMaxPercentOfAPILimit = MaxPercentOfLimitInPipe

        Next 'PipeIndex

        ' Sorted in ascending order of worst percentage, so the loop below walks the list from the
        ' end to report the most severe first.
        violationList = violationList.OrderBy(Function(x) x.maxPercentOfLimit).ToList

        If NumViolations > 0 Then

            MsgDataList = New List(Of String)
            MsgDataList.Add(NumViolations.ToString)
            MessageManager.addMessage(MessageMgr.messageTypeEnum.PFANumMaxPeakExceeded, MsgDataList, -1, False)

            MsgDataList = New List(Of String)
            MsgDataList.Add(NumViolations.ToString)
            MessageManager.addMessage(MessageMgr.messageTypeEnum.PSNumItems, MsgDataList, -1, False)

            ' Up to ten stations are listed. When there are more, an extra message states the cap.
            Dim MaxViolationsToList As Integer = 10

            If violationList.Count <= MaxViolationsToList Then
                ListLength = violationList.Count
            Else
                ListLength = MaxViolationsToList

                MsgDataList = New List(Of String)
                MsgDataList.Add(MaxViolationsToList.ToString)
                MessageManager.addMessage(MessageMgr.messageTypeEnum.PSMostSevere, MsgDataList, -1, False)

            End If

            'most severe first
            For Index As Integer = violationList.Count - 1 To (violationList.Count - ListLength) Step -1
                Dim violation As maxAPIViolationForPipeSection = violationList(Index)

                ' Amplitudes are reported in psi unless SI is the default. In that case, the limit
                ' and the amplitude are converted to kPa, while frequency and percentage stay
                ' unchanged.
                If Not ComponentData.ParameterData.SIDefault Then

                    MsgDataList = New List(Of String)
                    MsgDataList.Add(violation.pipeNumber.ToString)
                    MsgDataList.Add(violation.pipeStation.ToString)
                    MsgDataList.Add(CommonNumbers.FormatNum(violation.amplitudeLimit.ToString, 3, 0))
                    MsgDataList.Add(CommonNumbers.FormatNum(violation.harmonicFrequency.ToString, 3, 0))
                    MsgDataList.Add(CommonNumbers.FormatNum(violation.amplitude.ToString, 3, 0))
                    MsgDataList.Add(CommonNumbers.FormatNum(violation.maxPercentOfLimit.ToString, 3, 0))
                    MessageManager.addMessage(MessageMgr.messageTypeEnum.PSItemsPSI, MsgDataList, -1, False)

                Else

                    Dim amplitudeLimit_Kpa As Single = Units_Mod.ConvertPressure(violation.amplitudeLimit, "psia", "KPa", -1)
                    Dim amplitude_kpa As Single = Units_Mod.ConvertPressure(violation.amplitude, "psia", "KPa", -1)

                    MsgDataList = New List(Of String)
                    MsgDataList.Add(violation.pipeNumber.ToString)
                    MsgDataList.Add(violation.pipeStation.ToString)
                    MsgDataList.Add(CommonNumbers.FormatNum(amplitudeLimit_Kpa.ToString, 3, 0))
                    MsgDataList.Add(CommonNumbers.FormatNum(violation.harmonicFrequency.ToString, 3, 0))
                    MsgDataList.Add(CommonNumbers.FormatNum(amplitude_kpa.ToString, 3, 0))
                    MsgDataList.Add(CommonNumbers.FormatNum(violation.maxPercentOfLimit.ToString, 3, 0))
                    MessageManager.addMessage(MessageMgr.messageTypeEnum.PSItemsKPA, MsgDataList, -1, False)

                End If

            Next
        Else
            MessageManager.addMessage(MessageMgr.messageTypeEnum.PFAAllPeakPressOK, MsgDataList, -1, False)

            MsgDataList = New List(Of String)
            MessageManager.addMessage(MessageMgr.messageTypeEnum.PSAllOK, MsgDataList, -1, False)

        End If


        ' Reports the lowest station and its pressure in the units of PreferredUnits(11), along
        ' with how many other stations also fell below the margin.
        If NumPtsMinPressure > 0 And PipeIndexAtPressureBelowMinNeeded > 0 Then

            MsgDataList = New List(Of String)
            MsgDataList.Add(PipeObj(PipeIndexAtPressureBelowMinNeeded).NumberAndName(True, 1, True))
            MsgDataList.Add(PipeSectionIndexAtPressureBelowMinNeeded.ToString)
            ConvertedPressureMinDiff = Units_Mod.ConvertPressure(PressureBelowMinNeededAtPipe, "psid", _
                                                                 ComponentData.ParameterData.PreferredUnits(11), -1)
            ConvertedPressureMinDiff_String = CommonNumbers.FormattedNumber(ConvertedPressureMinDiff, _
                                                                            ConvertedPressureMinDiff, _
                                                                            ConvertedPressureMinDiff, -1)
            MsgDataList.Add(ConvertedPressureMinDiff_String.ToString)

            MsgDataList.Add(ComponentData.ParameterData.PreferredUnits(11))
            MsgDataList.Add((NumPtsMinPressure - 1).ToString)
            MessageManager.addMessage(MessageMgr.messageTypeEnum.PFAVaporPress, MsgDataList, -1, False)

            MsgDataList = New List(Of String)

            MsgDataList.Add(PipeObj(PipeIndexAtPressureBelowMinNeeded).NumberAndName(True, 1, True))
            MsgDataList.Add(PipeSectionIndexAtPressureBelowMinNeeded.ToString)
            MsgDataList.Add(Units_Mod.ConvertPressure(PressureBelowMinNeededAtPipe, "psid", _
                                                      ComponentData.ParameterData.PreferredUnits(11), -1).ToString)
            MsgDataList.Add(ComponentData.ParameterData.PreferredUnits(11))
            MessageManager.addMessage(MessageMgr.messageTypeEnum.PSBelowVaporMargins, MsgDataList, -1, False)

            ' The count of further stations is added only when more than one station fell below
            ' the margin.
            If NumPtsMinPressure > 1 Then

                MsgDataList = New List(Of String)
                MsgDataList.Add((NumPtsMinPressure - 1).ToString)
                MessageManager.addMessage(MessageMgr.messageTypeEnum.PSLocationsBelowVaporMargins, MsgDataList, -1, False)
            End If

        Else
            MsgDataList = New List(Of String)
            MessageManager.addMessage(MessageMgr.messageTypeEnum.PFAAllVaporPressOK, MsgDataList, -1, False)

            MsgDataList = New List(Of String)
            MessageManager.addMessage(MessageMgr.messageTypeEnum.PSAllVaporMarginsOK, MsgDataList, -1, False)

        End If

        TransOutFile.CloseFile(False)

    End Sub

    ''' <summary>
    ''' API 618 check. No checks are performed.
    ''' </summary>
    Friend Sub CheckAPI618()

    End Sub

    ''' <summary>
    ''' API 618 limit curve for graphs. Not generated.
    ''' </summary>
    ''' <param name="pipeTag">Pipe tag</param>
    ''' <param name="pipeSection">Pipe section</param>
    ''' <param name="units">Pressure units</param>
    ''' <returns>Nothing</returns>
    Friend Function CreateAPI618LimitCurveForGraphs(ByVal pipeTag As Integer,
                                                    ByVal pipeSection As Integer,
                                                    ByVal units As String) _
        As Tuple(Of Boolean, List(Of Single), List(Of Single))

        Return Nothing

    End Function

    ''' <summary>
    ''' Create set of API674 limit curve data for graphs
    ''' </summary>
    ''' <param name="pipeTag">Pipe tag to draw curve on</param>
    ''' <param name="units">Pressure units</param>
    ''' <returns>Tuple of True and lists of frequencies and limit curve values</returns>
    Friend Function CreateAPI674LimitCurveForGraphs(ByVal pipeTag As Integer,
                                                    ByVal units As String) _
        As Tuple(Of Boolean, List(Of Single), List(Of Single))


        Dim CurFreq As Single
        Dim CurMaxPressLim As Single
        Dim DimensionlessFreq As Double
        Dim LimitCurveFreqs As New List(Of Single)
        Dim LimitCurveVals As New List(Of Single)
        Dim PressConstBetaOneOverSix As Double
        Dim PipeIndex As Integer
        Dim CompressorSpeedRevsPerSec As Double

        ' The tag is turned into an array index, and the speed is chosen the same way as in
        ' CheckAPI674.
        PipeIndex = PipeIndexFromTag(pipeTag)

        If ComponentData.PFAParameters.PulsationFrequencyAnalysisMode = GlobalDeclarations.pulsationFreqAnalysisModeEnum.SteadyStatePulsation Then
            CompressorSpeedRevsPerSec = (ComponentData.PFAParameters.PFAPumpSpeed / 60)
        Else
            CompressorSpeedRevsPerSec = ComponentData.PFAParameters.PFAScenarioRPM / 60
        End If

        ' This is the same constant as in CheckAPI674, kept in Double here.
        PressConstBetaOneOverSix = 100 /
            Sqrt((PipeObj(PipeIndex).IDFeet(GlobalDeclarations.diaChangeEnum.diaSolverReduced) * 12 *
            CompressorSpeedRevsPerSec))

        ' Makes 101 points from 0 Hz to the cutoff in hundredths; a 100 Hz cutoff gives a point
        ' every 1 Hz.
        For counter As Integer = 0 To 100
            CurFreq = ComponentData.PFAParameters.PFACutoffFrequency * counter / 100
            DimensionlessFreq = CurFreq / CompressorSpeedRevsPerSec
            CurMaxPressLim = PressConstBetaOneOverSix / Sqrt(DimensionlessFreq)
            ' The limit is computed in psi and scaled by the size of 1 psi in the requested
            ' units (an amplitude, so gauge units scale as absolute ones).
            CurMaxPressLim *= Units_Mod.ConvertPressure(1, "psia", units, -1) - Units_Mod.ConvertPressure(0, "psia", units, -1)

            LimitCurveFreqs.Add(CurFreq)
            LimitCurveVals.Add(CurMaxPressLim)
        Next

        Return Tuple.Create(True, LimitCurveFreqs, LimitCurveVals)

    End Function

    ''' <summary>
    ''' Worst API limit violation at one pipe station
    ''' </summary>
    Private Structure maxAPIViolationForPipeSection
        ''' <summary>
        ''' Becomes True once any bin at the station passes 100 percent of the limit.
        ''' </summary>
        Friend violatedAPILimitation As Boolean
        ''' <summary>
        ''' Holds the pipe's Number, not its array index; the constructor looks the number up.
        ''' </summary>
        Friend pipeNumber As Integer
        Friend pipeStation As Integer
        Friend harmonicFrequency As Single
        Friend amplitude As Single
        Friend amplitudeLimit As Single
        Friend maxPercentOfLimit As Single

        ''' <summary>
        ''' Starts with no violation, -1 for the bin data and 0 for the worst percentage, so any
        ''' violating bin replaces these values.
        ''' </summary>
        Public Sub New(ByVal pipeIndex As Integer, ByVal pipeSection As Integer)
            violatedAPILimitation = False
            pipeNumber = PipeObj(pipeIndex).Number
            pipeStation = pipeSection
            harmonicFrequency = -1
            amplitude = -1
            amplitudeLimit = -1
            maxPercentOfLimit = 0
        End Sub

        ''' <summary>
        ''' Overwrites all four bin values together. CheckAPI674 calls it only with a larger
        ''' percentage than the one stored.
        ''' </summary>
        Friend Sub UpdateMaxViolationData(ByVal newFrequency As Single,
                                          ByVal newAmplitude As Single,
                                          ByVal newAmplitudeLimit As Single,
                                          ByVal newPercentOfLimit As Single)
            harmonicFrequency = newFrequency
            amplitude = newAmplitude
            amplitudeLimit = newAmplitudeLimit
            maxPercentOfLimit = newPercentOfLimit
        End Sub
    End Structure

    Friend Enum ExcitePumpFreqCellTypeEnum
        Unavailable = -1
        NotSelected = 0
        Selected = 1
    End Enum


End Module
