' Holds the pulsation frequency analysis settings for one analysis-setup section as a local copy
' of the shared PFA parameters. Callers use it to compare, report, validate and commit those
' settings. Construction pulls in the shared parameters and drops any pulse location whose tag no
' longer resolves to a known-flow or pump junction. SyncInternalData pulls the shared values in
' again later, and TransferDataToExternalObjects pushes the local copy back out. IsEquivalentTo
' and GetMyDifferencesListRelativeTo walk the same mode-dependent fields: the first stops at the
' first mismatch, while the second writes one readable line per difference. Status reports whether
' the pulse setup is complete for the current mode, and treats steady-state analyses and ignored
' PFA access as an optional default.
Namespace AnalysisSetup
''' <summary>
''' PFA_PulseSetup and ALL_SECTIONS_IN_GROUP are treated alike. For any other subsection,
''' IsEquivalentTo returns True and the differences list comes back empty.
''' </summary>
Friend Class PulsationData
    Inherits DataSection

    ''' <summary>
    ''' Working copy that the comparison, status and transfer methods all read. Edits made here
    ''' reach the rest of the system only through TransferDataToExternalObjects, and
    ''' SyncInternalData overwrites them from ComponentData.PFAParameters.
    ''' </summary>
    Friend localPFAParameters As ComponentData.PFAParamsStruct

    'Steady state pulsation
    Friend MinSectionCount As Integer 'Minimum Section Count for report
    Friend MinDurationSeconds As Single 'Minimum duration of outcome (in seconds) to be considered steady state

    ''' <summary>
    ''' Starts from the shared parameters, then checks that the stored pulse location still points
    ''' at a suitable junction. A section built after a junction was removed or changed type
    ''' therefore does not carry a stale tag.
    ''' </summary>
    Sub New()

        MyBase.New()

        ' Everything after this line changes only the local copy. The shared parameters keep an
        ' orphaned tag until TransferDataToExternalObjects is called.
        Me.localPFAParameters.CopyMeFrom(PFAParameters)

        'clean orphaned node tags
        If Me.localPFAParameters.PFAPulseLocationTag > 0 Then
            ' A tag of 0 or less means no location was set, so the lookup is skipped; otherwise
            ' the tag is turned into a junction index.
            Dim pulseLoc As Integer = JctIndexFromTag(Me.localPFAParameters.PFAPulseLocationTag)
            ' A non-positive index is treated as no junction found, and OrElse makes sure JctObj
            ' is indexed only when the index is positive. A junction that exists but is neither
            ' jctFlowKnown nor jctPump is rejected too. For example, if a tag resolves to index 5
            ' and that junction is a jctPump, the location is kept; if the same tag resolves to
            ' any other junction type, the location is cleared.
            If pulseLoc <= 0 OrElse Not (JctObj(pulseLoc).JctType = ComponentData.JunctionTypeEnum.jctFlowKnown Or JctObj(pulseLoc).JctType = ComponentData.JunctionTypeEnum.jctPump) Then
                ' Index and tag are zeroed together so the pair stays consistent. PulseSetupStatus
                ' then reports NaturalFrequencyEvaluation as Undefined, because the tag is no
                ' longer positive.
                Me.localPFAParameters.PFAPulseLocationJctIndex = 0
                Me.localPFAParameters.PFAPulseLocationTag = 0
            End If
        End If

        ' Both start at -1, a value no real count or duration can take, so a reader can tell they
        ' have not been worked out yet.
        Me.MinSectionCount = -1 'Make sure they are initialized to be re-calculated
        Me.MinDurationSeconds = -1 'Make sure they are initialized to be re-calculated

    End Sub

    ''' <summary>
    ''' Copies only localPFAParameters from another PulsationData. SubSection is not consulted and
    ''' MinSectionCount and MinDurationSeconds are left as they are. An argument of any other
    ''' DataSection type, or Nothing, leaves this instance untouched.
    ''' </summary>
    Friend Overrides Sub CopyMeFrom(ByVal PulsationDataIn As CodeBase.AnalysisSetup.DataSection,
                                    Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP)

        ' TryCast yields Nothing for a foreign section type, which the next test turns into a
        ' no-op.
        Dim pulsationData As PulsationData = TryCast(PulsationDataIn, PulsationData)
        If Not pulsationData Is Nothing Then
            With pulsationData
                Me.localPFAParameters.CopyMeFrom(.localPFAParameters)
            End With

        End If

    End Sub

    ''' <summary>
    ''' Returns False at the first field that differs and True otherwise. Which fields are compared
    ''' depends on the shared analysis mode, so settings belonging to an inactive mode never make
    ''' two sections differ. For example, two sections in None mode with different pump bores are
    ''' equivalent.
    ''' </summary>
    Friend Overrides Function IsEquivalentTo(ByVal PulsationDataIn As CodeBase.AnalysisSetup.DataSection,
                                           Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP) As Boolean

        ' A non-PulsationData or Nothing argument falls to the Else branch and counts as not
        ' equivalent.
        Dim AsIsData As PulsationData = TryCast(PulsationDataIn, PulsationData)

        If Not AsIsData Is Nothing Then
            With AsIsData

                ' Any other subsection skips every check and reaches the final Return True.
                If SubSection = Section.PFA_PulseSetup Or SubSection = Section.ALL_SECTIONS_IN_GROUP Then

                    ' The mode is compared first. Only when both modes agree can the Select on
                    ' this instance's mode stand for both objects.
                    If Not Me.localPFAParameters.PulsationFrequencyAnalysisMode = .localPFAParameters.PulsationFrequencyAnalysisMode Then
                        Return False
                    Else
                        Select Case Me.localPFAParameters.PulsationFrequencyAnalysisMode

                            Case pulsationFreqAnalysisModeEnum.None
                                'no necessary further evaluation

                            Case pulsationFreqAnalysisModeEnum.NaturalFrequencyEvaluation
                                ' Natural-frequency mode compares the pulse location, sample
                                ' count, cutoff settings, pulse source, pump geometry, magnitude
                                ' and start time.
                                If Not Me.localPFAParameters.PFAPulseLocationTag = .localPFAParameters.PFAPulseLocationTag Then Return False

                                If Not Me.localPFAParameters.MinNumFequencySamples = .localPFAParameters.MinNumFequencySamples Then Return False
                                If Not Me.localPFAParameters.PFACutoffFrequency = .localPFAParameters.PFACutoffFrequency Then Return False
                                If Not Me.localPFAParameters.PFACutoffFequencyType = .localPFAParameters.PFACutoffFequencyType Then Return False
                                ' Heads, speed and buffer for the cutoff matter only when the
                                ' cutoff type is pfacutofftypePDPump. Because the types already
                                ' matched on the line above, checking this instance's type is
                                ' enough.
                                If Me.localPFAParameters.PFACutoffFequencyType = ComponentData.pfacutofftypeEnum.pfacutofftypePDPump Then
                                    If Not Me.localPFAParameters.PFANumHeads_CutoffFreq = .localPFAParameters.PFANumHeads_CutoffFreq Then Return False
                                    If Not Me.localPFAParameters.PFAPumpSpeed_CutoffFreq = .localPFAParameters.PFAPumpSpeed_CutoffFreq Then Return False
                                    If Not Me.localPFAParameters.PFAPumpSpeedBuffer = .localPFAParameters.PFAPumpSpeedBuffer Then Return False
                                End If

                                If Not Me.localPFAParameters.PFAPulseSource = .localPFAParameters.PFAPulseSource Then Return False
                                ' Pump geometry, pressures and their unit strings are compared
                                ' only for a PD-pump pulse source. A value and its units are
                                ' compared separately, so the same quantity entered in other units
                                ' still counts as a change.
                                If Me.localPFAParameters.PFAPulseSource = PFAPulseSourceEnum.PFAPulseSourcePDPump Then

                                    If Not Me.localPFAParameters.PFAPumpMinRPM = .localPFAParameters.PFAPumpMinRPM Then Return False
                                    If Not Me.localPFAParameters.PFAPumpNumHeads = .localPFAParameters.PFAPumpNumHeads Then Return False
                                    If Not Me.localPFAParameters.PFAPumpBore = .localPFAParameters.PFAPumpBore Then Return False
                                    If Not Me.localPFAParameters.PFAPumpStroke = .localPFAParameters.PFAPumpStroke Then Return False
                                    If Not Me.localPFAParameters.PFAPumpRodLength = .localPFAParameters.PFAPumpRodLength Then Return False
                                    If Not Me.localPFAParameters.PFAPumpClearance = .localPFAParameters.PFAPumpClearance Then Return False
                                    If Not Me.localPFAParameters.PFAPumpSuctionPress = .localPFAParameters.PFAPumpSuctionPress Then Return False
                                    If Not Me.localPFAParameters.PFAPumpDischargePress = .localPFAParameters.PFAPumpDischargePress Then Return False

                                    If Not Me.localPFAParameters.PFAPumpMinRPMUnits = .localPFAParameters.PFAPumpMinRPMUnits Then Return False
                                    If Not Me.localPFAParameters.PFAPumpBoreUnits = .localPFAParameters.PFAPumpBoreUnits Then Return False
                                    If Not Me.localPFAParameters.PFAPumpStrokeUnits = .localPFAParameters.PFAPumpStrokeUnits Then Return False
                                    If Not Me.localPFAParameters.PFAPumpRodLengthUnits = .localPFAParameters.PFAPumpRodLengthUnits Then Return False
                                    If Not Me.localPFAParameters.PFAPumpClearanceUnits = .localPFAParameters.PFAPumpClearanceUnits Then Return False
                                    If Not Me.localPFAParameters.PFAPumpSuctionPressUnits = .localPFAParameters.PFAPumpSuctionPressUnits Then Return False
                                    If Not Me.localPFAParameters.PFAPumpDischargePressUnits = .localPFAParameters.PFAPumpDischargePressUnits Then Return False

                                End If

                                If Not Me.localPFAParameters.PFAPulseMagnitudeType = .localPFAParameters.PFAPulseMagnitudeType Then Return False
                                ' The magnitude value is compared whatever the magnitude type; its
                                ' units are compared only when the type is UserSpecified.
                                If Not Me.localPFAParameters.PFAUserPulseMagnitudeValue = .localPFAParameters.PFAUserPulseMagnitudeValue Then Return False
                                If Me.localPFAParameters.PFAPulseMagnitudeType = PFAParamsStruct.PulseMagnitudeType.UserSpecified _
                                    AndAlso Not Me.localPFAParameters.PFAPulseMagnitudeUnits = .localPFAParameters.PFAPulseMagnitudeUnits Then Return False

                                ' Start time and its units are tested together, and a change in
                                ' either returns False.
                                If Not Me.localPFAParameters.PFAPulseStartTime = .localPFAParameters.PFAPulseStartTime _
                                    Or Not Me.localPFAParameters.PFAPulseStartTimeUnits = .localPFAParameters.PFAPulseStartTimeUnits Then Return False

                            ' Steady-state mode compares the steadying flag, the pulse source with
                            ' its compressor tag, speed, heads and API 618 flag, then the cutoff
                            ' settings and the settling tolerances.
                            Case pulsationFreqAnalysisModeEnum.SteadyStatePulsation
                                If Not Me.localPFAParameters.UsePulsationSteadying = .localPFAParameters.UsePulsationSteadying Then Return False

                                If Not Me.localPFAParameters.PFAPulseSource = .localPFAParameters.PFAPulseSource Then Return False
                                ' These four pump fields are compared only for a PD-pump source;
                                ' for any other source they may differ freely.
                                If Me.localPFAParameters.PFAPulseSource = PFAPulseSourceEnum.PFAPulseSourcePDPump Then
                                    If Not Me.localPFAParameters.ReciprocatingCompressorTag = .localPFAParameters.ReciprocatingCompressorTag Then Return False
                                    If Not Me.localPFAParameters.PFAPumpSpeed = .localPFAParameters.PFAPumpSpeed Then Return False
                                    If Not Me.localPFAParameters.PFAPumpNumHeads = .localPFAParameters.PFAPumpNumHeads Then Return False
                                    If Not Me.localPFAParameters.EvaluatingAPI618 = .localPFAParameters.EvaluatingAPI618 Then Return False
                                End If

                                If Not Me.localPFAParameters.MinNumFequencySamples = .localPFAParameters.MinNumFequencySamples Then Return False
                                If Not Me.localPFAParameters.PFACutoffFrequency = .localPFAParameters.PFACutoffFrequency Then Return False
                                If Not Me.localPFAParameters.PFACutoffFequencyType = .localPFAParameters.PFACutoffFequencyType Then Return False
                                If Me.localPFAParameters.PFACutoffFequencyType = ComponentData.pfacutofftypeEnum.pfacutofftypePDPump Then
                                    If Not Me.localPFAParameters.PFANumHeads_CutoffFreq = .localPFAParameters.PFANumHeads_CutoffFreq Then Return False
                                    If Not Me.localPFAParameters.PFAPumpSpeed_CutoffFreq = .localPFAParameters.PFAPumpSpeed_CutoffFreq Then Return False
                                    If Not Me.localPFAParameters.PFAPumpSpeedBuffer = .localPFAParameters.PFAPumpSpeedBuffer Then Return False
                                End If

                                ' The tolerance type and every absolute, relative and
                                ' settling-block field are compared whatever the tolerance type
                                ' and whether or not UsePulsationSteadying is set.
                                If Not Me.localPFAParameters.AllowedMismatchAvgPressure_ToleranceType = .localPFAParameters.AllowedMismatchAvgPressure_ToleranceType Then Return False
                                If Not Me.localPFAParameters.AllowedMismatchAvgPressure_Absolute = .localPFAParameters.AllowedMismatchAvgPressure_Absolute Then Return False
                                If Not Me.localPFAParameters.AllowedMismatchAvgPressure_Absolute_Units = .localPFAParameters.AllowedMismatchAvgPressure_Absolute_Units Then Return False
                                If Not Me.localPFAParameters.AllowedMismatchAvgPressure_Relative = .localPFAParameters.AllowedMismatchAvgPressure_Relative Then Return False
                                If Not Me.localPFAParameters.MaximumSettlingBlocks = .localPFAParameters.MaximumSettlingBlocks Then Return False
                                If Not Me.localPFAParameters.RevolutionsOrStepsPerSettlingBlock = .localPFAParameters.RevolutionsOrStepsPerSettlingBlock Then Return False
                                If Not Me.localPFAParameters.SuccessiveSettlingBlocksRequired = .localPFAParameters.SuccessiveSettlingBlocksRequired Then Return False

                        End Select
                    End If
                End If
            End With
        Else
            ' Reached only when the argument is not a PulsationData.
            Return False
        End If

        ' Reached when the subsection is outside this group, the mode is None, or every compared
        ' field matched.
        Return True 'we're good

    End Function

    ''' <summary>
    ''' Builds one line per differing input through GetDifferenceStringForInput, passing the
    ''' argument's value before this instance's. It follows the same mode branches as IsEquivalentTo
    ''' but keeps going after a difference, and puts a value and its units on one line. A
    ''' non-PulsationData argument or another subsection gives an empty builder.
    ''' </summary>
    Friend Overrides Function GetMyDifferencesListRelativeTo(ByVal PulsationDataIn As CodeBase.AnalysisSetup.DataSection,
                                          Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP) As System.Text.StringBuilder

        Dim Differences As New System.Text.StringBuilder

        ' A failed cast skips every check and leaves the builder empty.
        Dim AsIsData As PulsationData = TryCast(PulsationDataIn, PulsationData)
        If Not AsIsData Is Nothing Then
            With AsIsData

                If SubSection = Section.PFA_PulseSetup Or SubSection = Section.ALL_SECTIONS_IN_GROUP Then

                    ' When the modes differ, only the mode line is written and no other field is
                    ' listed.
                    If Not Me.localPFAParameters.PulsationFrequencyAnalysisMode = .localPFAParameters.PulsationFrequencyAnalysisMode Then
                        Differences.AppendLine(GetDifferenceStringForInput("Pulsation Frequency Analysis Mode", .localPFAParameters.PulsationFrequencyAnalysisMode, Me.localPFAParameters.PulsationFrequencyAnalysisMode))

                    Else
                        Select Case Me.localPFAParameters.PulsationFrequencyAnalysisMode
                            Case pulsationFreqAnalysisModeEnum.None
                                'no further evaluation needed
                            Case pulsationFreqAnalysisModeEnum.NaturalFrequencyEvaluation
                                ' A tag of 0 is shown as "Undefined" instead of the number, so a
                                ' cleared pulse location reads plainly in the list.
                                If Not Me.localPFAParameters.PFAPulseLocationTag = .localPFAParameters.PFAPulseLocationTag Then Differences.AppendLine(GetDifferenceStringForInput("Pulse Applied At", If(.localPFAParameters.PFAPulseLocationTag = 0, "Undefined", .localPFAParameters.PFAPulseLocationTag), If(Me.localPFAParameters.PFAPulseLocationTag = 0, "Undefined", Me.localPFAParameters.PFAPulseLocationTag)))

                                ' When the cutoff types differ, only the type is reported:
                                ' "Calculated" for pfacutofftypePDPump, "User-Specified"
                                ' otherwise. When they match, only the fields that type uses are
                                ' listed. For example, with both sides user type at 50 and 60 Hz,
                                ' one "Cutoff Frequency" line carries "50 Hz" and "60 Hz" in
                                ' argument-then-this order.
                                If Not Me.localPFAParameters.PFACutoffFequencyType = .localPFAParameters.PFACutoffFequencyType Then
                                    Differences.AppendLine(GetDifferenceStringForInput("Cutoff Frequency Type", If(.localPFAParameters.PFACutoffFequencyType = pfacutofftypeEnum.pfacutofftypePDPump, "Calculated", "User-Specified"), If(Me.localPFAParameters.PFACutoffFequencyType = pfacutofftypeEnum.pfacutofftypePDPump, "Calculated", "User-Specified")))
                                Else
                                    Select Case Me.localPFAParameters.PFACutoffFequencyType
                                        Case pfacutofftypeEnum.pfacutofftypeUser
                                            If Not Me.localPFAParameters.PFACutoffFrequency = .localPFAParameters.PFACutoffFrequency Then Differences.AppendLine(GetDifferenceStringForInput("Cutoff Frequency", .localPFAParameters.PFACutoffFrequency & " Hz", Me.localPFAParameters.PFACutoffFrequency & " Hz"))

                                        Case pfacutofftypeEnum.pfacutofftypePDPump
                                            If Not Me.localPFAParameters.PFANumHeads_CutoffFreq = .localPFAParameters.PFANumHeads_CutoffFreq Then Differences.AppendLine(GetDifferenceStringForInput("Number of Heads for Cutoff Frequency", .localPFAParameters.PFANumHeads_CutoffFreq, Me.localPFAParameters.PFANumHeads_CutoffFreq))
                                            If Not Me.localPFAParameters.PFAPumpSpeed_CutoffFreq = .localPFAParameters.PFAPumpSpeed_CutoffFreq Then Differences.AppendLine(GetDifferenceStringForInput("Speed for Cutoff Frequency", .localPFAParameters.PFAPumpSpeed_CutoffFreq & " RPM", Me.localPFAParameters.PFAPumpSpeed_CutoffFreq & " RPM"))
                                            If Not Me.localPFAParameters.PFAPumpSpeedBuffer = .localPFAParameters.PFAPumpSpeedBuffer Then Differences.AppendLine(GetDifferenceStringForInput("Speed Buffer", .localPFAParameters.PFAPumpSpeedBuffer & " %", Me.localPFAParameters.PFAPumpSpeedBuffer & " %"))
                                    End Select
                                End If

                                ' In this mode the pulse source is worded as a checkbox state,
                                ' "Checked" or "Unchecked". PFAPulseSourceOther lists nothing
                                ' further.
                                If Not Me.localPFAParameters.PFAPulseSource = .localPFAParameters.PFAPulseSource Then
                                    Differences.AppendLine(GetDifferenceStringForInput("Excitation RPM Scenarios", If(.localPFAParameters.PFAPulseSource = PFAPulseSourceEnum.PFAPulseSourcePDPump, "Checked", "Unchecked"), If(Me.localPFAParameters.PFAPulseSource = PFAPulseSourceEnum.PFAPulseSourcePDPump, "Checked", "Unchecked")))
                                Else
                                    Select Case Me.localPFAParameters.PFAPulseSource
                                        Case PFAPulseSourceEnum.PFAPulseSourceOther
                                        Case PFAPulseSourceEnum.PFAPulseSourcePDPump
                                            ' Each value is tested together with its units, so a
                                            ' change of units alone still yields a line. The
                                            ' minimum-speed text is always labelled "RPM" whatever
                                            ' PFAPumpMinRPMUnits holds, and clearance is always
                                            ' shown with "%".
                                            If Not Me.localPFAParameters.PFAPumpMinRPM = .localPFAParameters.PFAPumpMinRPM _
                                            Or Not Me.localPFAParameters.PFAPumpMinRPMUnits = .localPFAParameters.PFAPumpMinRPMUnits Then Differences.AppendLine(GetDifferenceStringForInput("Minimum Pump Speed", .localPFAParameters.PFAPumpMinRPM & " RPM", Me.localPFAParameters.PFAPumpMinRPM & " RPM"))
                                            If Not Me.localPFAParameters.PFAPumpNumHeads = .localPFAParameters.PFAPumpNumHeads Then Differences.AppendLine(GetDifferenceStringForInput("Number of Heads", .localPFAParameters.PFAPumpNumHeads, Me.localPFAParameters.PFAPumpNumHeads))
                                            If Not Me.localPFAParameters.PFAPumpBore = .localPFAParameters.PFAPumpBore _
                                            Or Not Me.localPFAParameters.PFAPumpBoreUnits = .localPFAParameters.PFAPumpBoreUnits Then Differences.AppendLine(GetDifferenceStringForInput("Bore", .localPFAParameters.PFAPumpBore & " " & .localPFAParameters.PFAPumpBoreUnits, Me.localPFAParameters.PFAPumpBore & " " & Me.localPFAParameters.PFAPumpBoreUnits))
                                            If Not Me.localPFAParameters.PFAPumpStroke = .localPFAParameters.PFAPumpStroke _
                                            Or Not Me.localPFAParameters.PFAPumpStrokeUnits = .localPFAParameters.PFAPumpStrokeUnits Then Differences.AppendLine(GetDifferenceStringForInput("Stroke", .localPFAParameters.PFAPumpStroke & " " & .localPFAParameters.PFAPumpStrokeUnits, Me.localPFAParameters.PFAPumpStroke & " " & Me.localPFAParameters.PFAPumpStrokeUnits))
                                            If Not Me.localPFAParameters.PFAPumpRodLength = .localPFAParameters.PFAPumpRodLength _
                                            Or Not Me.localPFAParameters.PFAPumpRodLengthUnits = .localPFAParameters.PFAPumpRodLengthUnits Then Differences.AppendLine(GetDifferenceStringForInput("Rod Length", .localPFAParameters.PFAPumpRodLength & " " & .localPFAParameters.PFAPumpRodLengthUnits, Me.localPFAParameters.PFAPumpRodLength & " " & Me.localPFAParameters.PFAPumpRodLengthUnits))
                                            If Not Me.localPFAParameters.PFAPumpClearance = .localPFAParameters.PFAPumpClearance _
                                            Or Not Me.localPFAParameters.PFAPumpClearanceUnits = .localPFAParameters.PFAPumpClearanceUnits Then Differences.AppendLine(GetDifferenceStringForInput("Clearance", .localPFAParameters.PFAPumpClearance & "%", Me.localPFAParameters.PFAPumpClearance & "%"))
                                            If Not Me.localPFAParameters.PFAPumpSuctionPress = .localPFAParameters.PFAPumpSuctionPress _
                                            Or Not Me.localPFAParameters.PFAPumpSuctionPressUnits = .localPFAParameters.PFAPumpSuctionPressUnits Then Differences.AppendLine(GetDifferenceStringForInput("Suction Pressure", .localPFAParameters.PFAPumpSuctionPress & " " & .localPFAParameters.PFAPumpSuctionPressUnits, Me.localPFAParameters.PFAPumpSuctionPress & " " & Me.localPFAParameters.PFAPumpSuctionPressUnits))
                                            If Not Me.localPFAParameters.PFAPumpDischargePress = .localPFAParameters.PFAPumpDischargePress _
                                            Or Not Me.localPFAParameters.PFAPumpDischargePressUnits = .localPFAParameters.PFAPumpDischargePressUnits Then Differences.AppendLine(GetDifferenceStringForInput("Discharge Pressure", .localPFAParameters.PFAPumpDischargePress & " " & .localPFAParameters.PFAPumpDischargePressUnits, Me.localPFAParameters.PFAPumpDischargePress & " " & Me.localPFAParameters.PFAPumpDischargePressUnits))
                                    End Select
                                End If

                                ' The magnitude type reads as "Automatic" or "User-Specified". An
                                ' automatic magnitude has no value to list, so only UserSpecified
                                ' adds a line.
                                If Not Me.localPFAParameters.PFAPulseMagnitudeType = .localPFAParameters.PFAPulseMagnitudeType Then
                                    Differences.AppendLine(GetDifferenceStringForInput("Pulse Magnitude Type", If(.localPFAParameters.PFAPulseMagnitudeType = PFAParamsStruct.PulseMagnitudeType.AutomaticallyCalculated, "Automatic", "User-Specified"), If(Me.localPFAParameters.PFAPulseMagnitudeType = PFAParamsStruct.PulseMagnitudeType.AutomaticallyCalculated, "Automatic", "User-Specified")))
                                Else
                                    Select Case Me.localPFAParameters.PFAPulseMagnitudeType
                                        Case PFAParamsStruct.PulseMagnitudeType.AutomaticallyCalculated
                                        Case PFAParamsStruct.PulseMagnitudeType.UserSpecified
                                            If Not Me.localPFAParameters.PFAUserPulseMagnitudeValue = .localPFAParameters.PFAUserPulseMagnitudeValue _
                                            Or Not Me.localPFAParameters.PFAPulseMagnitudeUnits = .localPFAParameters.PFAPulseMagnitudeUnits Then Differences.AppendLine(GetDifferenceStringForInput("Pulse Magnitude", .localPFAParameters.PFAUserPulseMagnitudeValue & " " & .localPFAParameters.PFAPulseMagnitudeUnits, Me.localPFAParameters.PFAUserPulseMagnitudeValue & " " & Me.localPFAParameters.PFAPulseMagnitudeUnits))
                                    End Select
                                End If

                                If Not Me.localPFAParameters.PFAPulseStartTime = .localPFAParameters.PFAPulseStartTime _
                                    Or Not Me.localPFAParameters.PFAPulseStartTimeUnits = .localPFAParameters.PFAPulseStartTimeUnits Then Differences.AppendLine(GetDifferenceStringForInput("Pulse Start Time", .localPFAParameters.PFAPulseStartTime & " " & .localPFAParameters.PFAPulseStartTimeUnits, Me.localPFAParameters.PFAPulseStartTime & " " & Me.localPFAParameters.PFAPulseStartTimeUnits))

                            ' Steady-state reporting covers steadying, pulse source and pump
                            ' identity, cutoff, tolerance, and settling blocks.
                            Case pulsationFreqAnalysisModeEnum.SteadyStatePulsation
                                If Not Me.localPFAParameters.UsePulsationSteadying = .localPFAParameters.UsePulsationSteadying Then Differences.AppendLine(GetDifferenceStringForInput("Use Pulsation Steadying", .localPFAParameters.UsePulsationSteadying, Me.localPFAParameters.UsePulsationSteadying))

                                ' Here the same pulse source reads as "Reciprocating Pump" or
                                ' "Other", unlike the checkbox wording used for natural frequency.
                                If Not Me.localPFAParameters.PFAPulseSource = .localPFAParameters.PFAPulseSource Then
                                    Differences.AppendLine(GetDifferenceStringForInput("Pulsation Source", If(.localPFAParameters.PFAPulseSource = PFAPulseSourceEnum.PFAPulseSourcePDPump, "Reciprocating Pump", "Other"), If(Me.localPFAParameters.PFAPulseSource = PFAPulseSourceEnum.PFAPulseSourcePDPump, "Reciprocating Pump", "Other")))
                                Else
                                    Select Case Me.localPFAParameters.PFAPulseSource
                                        Case PFAPulseSourceEnum.PFAPulseSourceOther
                                        Case PFAPulseSourceEnum.PFAPulseSourcePDPump
                                            Dim APIStandardLabel As String
                                            Dim TagLabel As String
                                            ' Labels depend on GetAppNumber: 9 gives the pump-tag
                                            ' and API 674 labels, 20 gives the compressor-tag and
                                            ' API 618 labels. The EvaluatingAPI618 flag and the
                                            ' tag are reported under whichever labels were chosen.
                                            If GetAppNumber("") = 9 Then
                                                TagLabel = "Reciprocating Pump Tag"
                                                APIStandardLabel = "API Standard 674"
                                            ElseIf GetAppNumber("") = 20 Then
                                                TagLabel = "Reciprocating Compressor Tag"
                                                APIStandardLabel = "API Standard 618"
                                            End If
                                            If Not Me.localPFAParameters.EvaluatingAPI618 = .localPFAParameters.EvaluatingAPI618 Then Differences.AppendLine(GetDifferenceStringForInput(APIStandardLabel, If(.localPFAParameters.EvaluatingAPI618, "Evaluated", "Not Evaluated"), If(Me.localPFAParameters.EvaluatingAPI618, "Evaluated", "Not Evaluated")))
                                            ' When the tags differ, tag 0 shows as "User" and
                                            ' heads and speed are not listed. Heads and speed are
                                            ' compared only when the tags match.
                                            If Not Me.localPFAParameters.ReciprocatingCompressorTag = .localPFAParameters.ReciprocatingCompressorTag Then
                                                Differences.AppendLine(GetDifferenceStringForInput(TagLabel, If(.localPFAParameters.ReciprocatingCompressorTag = 0, "User", .localPFAParameters.ReciprocatingCompressorTag), If(Me.localPFAParameters.ReciprocatingCompressorTag = 0, "User", Me.localPFAParameters.ReciprocatingCompressorTag)))
                                            Else
                                                If Not Me.localPFAParameters.PFAPumpNumHeads = .localPFAParameters.PFAPumpNumHeads Then Differences.AppendLine(GetDifferenceStringForInput("Number of Heads", .localPFAParameters.PFAPumpNumHeads, Me.localPFAParameters.PFAPumpNumHeads))
                                                If Not Me.localPFAParameters.PFAPumpSpeed = .localPFAParameters.PFAPumpSpeed Then Differences.AppendLine(GetDifferenceStringForInput("Speed", .localPFAParameters.PFAPumpSpeed & " RPM", Me.localPFAParameters.PFAPumpSpeed & " RPM"))
                                            End If
                                    End Select
                                End If

                                ' Same cutoff reporting as in the natural-frequency branch, with
                                ' title-cased labels.
                                If Not Me.localPFAParameters.PFACutoffFequencyType = .localPFAParameters.PFACutoffFequencyType Then
                                    Differences.AppendLine(GetDifferenceStringForInput("Cutoff Frequency Type", If(.localPFAParameters.PFACutoffFequencyType = pfacutofftypeEnum.pfacutofftypePDPump, "Calculated", "User-Specified"), If(Me.localPFAParameters.PFACutoffFequencyType = pfacutofftypeEnum.pfacutofftypePDPump, "Calculated", "User-Specified")))
                                Else
                                    Select Case Me.localPFAParameters.PFACutoffFequencyType
                                        Case pfacutofftypeEnum.pfacutofftypeUser
                                            If Not Me.localPFAParameters.PFACutoffFrequency = .localPFAParameters.PFACutoffFrequency Then Differences.AppendLine(GetDifferenceStringForInput("Cutoff Frequency", .localPFAParameters.PFACutoffFrequency & " Hz", Me.localPFAParameters.PFACutoffFrequency & " Hz"))

                                        Case pfacutofftypeEnum.pfacutofftypePDPump
                                            If Not Me.localPFAParameters.PFANumHeads_CutoffFreq = .localPFAParameters.PFANumHeads_CutoffFreq Then Differences.AppendLine(GetDifferenceStringForInput("Number Of Heads For Cutoff Frequency", .localPFAParameters.PFANumHeads_CutoffFreq, Me.localPFAParameters.PFANumHeads_CutoffFreq))
                                            If Not Me.localPFAParameters.PFAPumpSpeed_CutoffFreq = .localPFAParameters.PFAPumpSpeed_CutoffFreq Then Differences.AppendLine(GetDifferenceStringForInput("Speed For Cutoff Frequency", .localPFAParameters.PFAPumpSpeed_CutoffFreq & " RPM", Me.localPFAParameters.PFAPumpSpeed_CutoffFreq & " RPM"))
                                            If Not Me.localPFAParameters.PFAPumpSpeedBuffer = .localPFAParameters.PFAPumpSpeedBuffer Then Differences.AppendLine(GetDifferenceStringForInput("Speed Buffer", .localPFAParameters.PFAPumpSpeedBuffer & " %", Me.localPFAParameters.PFAPumpSpeedBuffer & " %"))
                                    End Select
                                End If

                                ' When the tolerance types differ, each side's enum is mapped to
                                ' its display text and one line is written for the type alone.
                                If Not Me.localPFAParameters.AllowedMismatchAvgPressure_ToleranceType = .localPFAParameters.AllowedMismatchAvgPressure_ToleranceType Then
                                    Dim asisTolType As String
                                    Select Case .localPFAParameters.AllowedMismatchAvgPressure_ToleranceType
                                        Case PFAParamsStruct.ToleranceType.BothAbsoluteAndRelative
                                            asisTolType = "Both Absolute and Relative"
                                        Case PFAParamsStruct.ToleranceType.EitherAbsoluteOrRelative
                                            asisTolType = "Either Absolute or Relative"
                                        Case PFAParamsStruct.ToleranceType.AbsoluteOnly
                                            asisTolType = "Absolute Only"
                                        Case PFAParamsStruct.ToleranceType.RelativeOnly
                                            asisTolType = "Relative Only"
                                    End Select
                                    Dim thisTolType As String
                                    Select Case Me.localPFAParameters.AllowedMismatchAvgPressure_ToleranceType
                                        Case PFAParamsStruct.ToleranceType.BothAbsoluteAndRelative
                                            thisTolType = "Both Absolute and Relative"
                                        Case PFAParamsStruct.ToleranceType.EitherAbsoluteOrRelative
                                            thisTolType = "Either Absolute or Relative"
                                        Case PFAParamsStruct.ToleranceType.AbsoluteOnly
                                            thisTolType = "Absolute Only"
                                        Case PFAParamsStruct.ToleranceType.RelativeOnly
                                            thisTolType = "Relative Only"
                                    End Select
                                    Differences.AppendLine(GetDifferenceStringForInput("Average Pressure Tolerance Type", asisTolType, thisTolType))
                                Else
                                    ' With equal types, Both and Either report the absolute value
                                    ' with units and the relative percentage; AbsoluteOnly reports
                                    ' only the absolute pair and RelativeOnly only the percentage.
                                    ' For example, RelativeOnly at 5 versus 10 gives one line, "5
                                    ' %" against "10 %", and a changed absolute tolerance under
                                    ' RelativeOnly is not listed.
                                    Select Case .localPFAParameters.AllowedMismatchAvgPressure_ToleranceType
                                        Case PFAParamsStruct.ToleranceType.BothAbsoluteAndRelative
                                            If Not Me.localPFAParameters.AllowedMismatchAvgPressure_Absolute = .localPFAParameters.AllowedMismatchAvgPressure_Absolute _
                                                Or Not Me.localPFAParameters.AllowedMismatchAvgPressure_Absolute_Units = .localPFAParameters.AllowedMismatchAvgPressure_Absolute_Units Then Differences.AppendLine(GetDifferenceStringForInput("Absolute Average Pressure Tolerance", .localPFAParameters.AllowedMismatchAvgPressure_Absolute & " " & .localPFAParameters.AllowedMismatchAvgPressure_Absolute_Units, Me.localPFAParameters.AllowedMismatchAvgPressure_Absolute & " " & Me.localPFAParameters.AllowedMismatchAvgPressure_Absolute_Units))
                                            If Not Me.localPFAParameters.AllowedMismatchAvgPressure_Relative = .localPFAParameters.AllowedMismatchAvgPressure_Relative Then Differences.AppendLine(GetDifferenceStringForInput("Relative Average Pressure Tolerance", .localPFAParameters.AllowedMismatchAvgPressure_Relative & " %", Me.localPFAParameters.AllowedMismatchAvgPressure_Relative & " %"))
                                        Case PFAParamsStruct.ToleranceType.EitherAbsoluteOrRelative
                                            If Not Me.localPFAParameters.AllowedMismatchAvgPressure_Absolute = .localPFAParameters.AllowedMismatchAvgPressure_Absolute _
                                                Or Not Me.localPFAParameters.AllowedMismatchAvgPressure_Absolute_Units = .localPFAParameters.AllowedMismatchAvgPressure_Absolute_Units Then Differences.AppendLine(GetDifferenceStringForInput("Absolute Average Pressure Tolerance", .localPFAParameters.AllowedMismatchAvgPressure_Absolute & " " & .localPFAParameters.AllowedMismatchAvgPressure_Absolute_Units, Me.localPFAParameters.AllowedMismatchAvgPressure_Absolute & " " & Me.localPFAParameters.AllowedMismatchAvgPressure_Absolute_Units))
                                            If Not Me.localPFAParameters.AllowedMismatchAvgPressure_Relative = .localPFAParameters.AllowedMismatchAvgPressure_Relative Then Differences.AppendLine(GetDifferenceStringForInput("Relative Average Pressure Tolerance", .localPFAParameters.AllowedMismatchAvgPressure_Relative & " %", Me.localPFAParameters.AllowedMismatchAvgPressure_Relative & " %"))
                                        Case PFAParamsStruct.ToleranceType.AbsoluteOnly
                                            If Not Me.localPFAParameters.AllowedMismatchAvgPressure_Absolute = .localPFAParameters.AllowedMismatchAvgPressure_Absolute _
                                                Or Not Me.localPFAParameters.AllowedMismatchAvgPressure_Absolute_Units = .localPFAParameters.AllowedMismatchAvgPressure_Absolute_Units Then Differences.AppendLine(GetDifferenceStringForInput("Absolute Average Pressure Tolerance", .localPFAParameters.AllowedMismatchAvgPressure_Absolute & " " & .localPFAParameters.AllowedMismatchAvgPressure_Absolute_Units, Me.localPFAParameters.AllowedMismatchAvgPressure_Absolute & " " & Me.localPFAParameters.AllowedMismatchAvgPressure_Absolute_Units))
                                        Case PFAParamsStruct.ToleranceType.RelativeOnly
                                            If Not Me.localPFAParameters.AllowedMismatchAvgPressure_Relative = .localPFAParameters.AllowedMismatchAvgPressure_Relative Then Differences.AppendLine(GetDifferenceStringForInput("Relative Average Pressure Tolerance", .localPFAParameters.AllowedMismatchAvgPressure_Relative & " %", Me.localPFAParameters.AllowedMismatchAvgPressure_Relative & " %"))
                                    End Select
                                End If

                                ' Settling-block fields are listed whether or not
                                ' UsePulsationSteadying is on.
                                If Not Me.localPFAParameters.MaximumSettlingBlocks = .localPFAParameters.MaximumSettlingBlocks Then Differences.AppendLine(GetDifferenceStringForInput("Maximum Settling Blocks", .localPFAParameters.MaximumSettlingBlocks, Me.localPFAParameters.MaximumSettlingBlocks))
                                ' The pulse source is part of this test because it decides whether
                                ' the count reads as "Revolutions" (PD pump) or "Steps". With
                                ' equal counts, a source change still produces a line, such as "4
                                ' Steps" against "4 Revolutions".
                                If Not Me.localPFAParameters.RevolutionsOrStepsPerSettlingBlock = .localPFAParameters.RevolutionsOrStepsPerSettlingBlock _
                                    Or Not Me.localPFAParameters.PFAPulseSource = .localPFAParameters.PFAPulseSource Then Differences.AppendLine(GetDifferenceStringForInput("Revolutions or Steps Per Settling Block", If(.localPFAParameters.PFAPulseSource = PFAPulseSourceEnum.PFAPulseSourcePDPump, .localPFAParameters.RevolutionsOrStepsPerSettlingBlock & " Revolutions", .localPFAParameters.RevolutionsOrStepsPerSettlingBlock & " Steps"), If(Me.localPFAParameters.PFAPulseSource = PFAPulseSourceEnum.PFAPulseSourcePDPump, Me.localPFAParameters.RevolutionsOrStepsPerSettlingBlock & " Revolutions", Me.localPFAParameters.RevolutionsOrStepsPerSettlingBlock & " Steps")))
                                If Not Me.localPFAParameters.SuccessiveSettlingBlocksRequired = .localPFAParameters.SuccessiveSettlingBlocksRequired Then Differences.AppendLine(GetDifferenceStringForInput("Successive Settling Blocks Required", .localPFAParameters.SuccessiveSettlingBlocksRequired, Me.localPFAParameters.SuccessiveSettlingBlocksRequired))

                        End Select
                    End If

                End If
            End With
        End If

        ' A leading line break is added only when at least one line was written, so an empty
        ' result stays empty.
        If Differences.Length > 0 Then Differences.Insert(0, vbCrLf)

        Return Differences

    End Function

    ''' <summary>
    ''' Pushes the whole local copy to ComponentData.PFAParameters and ignores SubSection. This is
    ''' the only method here that changes the shared parameters, including clearing an orphaned
    ''' pulse tag found by the constructor.
    ''' </summary>
    Friend Overrides Sub TransferDataToExternalObjects(Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP)

        'Sync data with rest of system
        ComponentData.PFAParameters.CopyMeFrom(Me.localPFAParameters)

    End Sub

    ''' <summary>
    ''' PFA_PulseSetup returns PulseSetupStatus directly, and ALL_SECTIONS_IN_GROUP folds that
    ''' result into Defined or Undefined.
    ''' </summary>
    Friend Overrides Function Status(Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP) _
        As Status

        Select Case SubSection

            Case Section.PFA_PulseSetup
                Return Me.PulseSetupStatus

            Case Section.ALL_SECTIONS_IN_GROUP

                ' Starts as Defined, so a group whose pulse-setup section is not valid for the
                ' running app counts as complete.
                Dim overallstatus = Global.CodeBase.AnalysisSetup.Status.Defined

                If IsAnalysisSetupSectionValidForApp(Section.PFA_PulseSetup) Then
                    ' Defined and both optional statuses count as complete; anything else makes
                    ' the group Undefined. Each comparison calls Status again, so PulseSetupStatus
                    ' can run up to three times. For example, a steady analysis gives
                    ' OptionalDefault and the group stays Defined; natural frequency with no pulse
                    ' location gives Undefined and so does the group.
                    If Me.Status(Section.PFA_PulseSetup) <> Global.CodeBase.AnalysisSetup.Status.Defined And
                    Not Me.Status(Section.PFA_PulseSetup) = Global.CodeBase.AnalysisSetup.Status.OptionalDefault And
                    Not Me.Status(Section.PFA_PulseSetup) = Global.CodeBase.AnalysisSetup.Status.OptionalUserDefined Then
                        overallstatus = Global.CodeBase.AnalysisSetup.Status.Undefined
                    End If
                End If
                Return overallstatus
        End Select

    End Function

    ''' <summary>
    ''' Checks run in order and return Undefined at the first missing or out-of-range input; Defined
    ''' comes back only when none fail. The two early exits make the section optional whenever PFA
    ''' access is ignored or the analysis is steady.
    ''' </summary>
    Private Function PulseSetupStatus() As Global.CodeBase.AnalysisSetup.Status

        'If PFA Ignored, never checked
        If FORMMDI.pfaAccess = pfaAccessEnum.pfaAccessIgnore Then Return Global.CodeBase.AnalysisSetup.Status.OptionalDefault

        If FORMMDI.AnalysisType = analysisTypeEnum.analysisTypeSteady Then Return Global.CodeBase.AnalysisSetup.Status.OptionalDefault 'only for transient analysis

        With Me.localPFAParameters
            Select Case .PulsationFrequencyAnalysisMode

                ' With mode None there is nothing to fill in.
                Case pulsationFreqAnalysisModeEnum.None
                    Return Global.CodeBase.AnalysisSetup.Status.Defined

                Case pulsationFreqAnalysisModeEnum.NaturalFrequencyEvaluation
                    ' Requires a positive pulse-location tag and sample count. A tag the
                    ' constructor zeroed because its junction was gone or of the wrong type fails
                    ' here.
                    If Not .PFAPulseLocationTag > 0 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                    If Not .MinNumFequencySamples > 0 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                    ' A cutoff frequency of -1 marks it unset and fails for either cutoff type. A
                    ' PD-pump cutoff also needs positive heads and speed, while a buffer of 0
                    ' passes because only negative values fail.
                    If .PFACutoffFequencyType = pfacutofftypeEnum.pfacutofftypePDPump Then
                        If Not .PFANumHeads_CutoffFreq > 0 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                        If Not .PFAPumpSpeed_CutoffFreq > 0 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                        If .PFAPumpSpeedBuffer < 0 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                        If .PFACutoffFrequency = -1 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                    Else
                        If .PFACutoffFrequency = -1 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                    End If

                    ' For a PD-pump source, the head count must be positive and each of the seven
                    ' pump inputs must carry existing units per CommonStrings.UnitsExist. The
                    ' numeric bore, stroke, clearance and pressure values are not range-checked
                    ' here.
                    If .PFAPulseSource = PFAPulseSourceEnum.PFAPulseSourcePDPump Then
                        If Not CommonStrings.UnitsExist(.PFAPumpMinRPMUnits) Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                        If Not .PFAPumpNumHeads > 0 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                        If Not CommonStrings.UnitsExist(.PFAPumpBoreUnits) Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                        If Not CommonStrings.UnitsExist(.PFAPumpStrokeUnits) Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                        If Not CommonStrings.UnitsExist(.PFAPumpRodLengthUnits) Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                        If Not CommonStrings.UnitsExist(.PFAPumpClearanceUnits) Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                        If Not CommonStrings.UnitsExist(.PFAPumpSuctionPressUnits) Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                        If Not CommonStrings.UnitsExist(.PFAPumpDischargePressUnits) Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                    End If
                    ' A user-specified magnitude must be above zero. The start-time units are
                    ' required whatever the magnitude type.
                    If .PFAPulseMagnitudeType = PFAParamsStruct.PulseMagnitudeType.UserSpecified Then
                        If Not .PFAUserPulseMagnitudeValue > 0 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                    End If
                    If Not CommonStrings.UnitsExist(.PFAPulseStartTimeUnits) Then Return Global.CodeBase.AnalysisSetup.Status.Undefined

                Case pulsationFreqAnalysisModeEnum.SteadyStatePulsation
                    ' Steady state requires positive speed and heads for a PD pump, then applies
                    ' the same sample-count and cutoff rules as natural frequency.
                    If .PFAPulseSource = PFAPulseSourceEnum.PFAPulseSourcePDPump Then
                        If .PFAPumpSpeed <= 0 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                        If .PFAPumpNumHeads <= 0 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                    End If
                    If Not .MinNumFequencySamples > 0 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                    If .PFACutoffFequencyType = pfacutofftypeEnum.pfacutofftypePDPump Then
                        If Not .PFANumHeads_CutoffFreq > 0 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                        If Not .PFAPumpSpeed_CutoffFreq > 0 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                        If .PFAPumpSpeedBuffer < 0 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                        If .PFACutoffFrequency = -1 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                    Else
                        If .PFACutoffFrequency = -1 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                    End If
                    ' Tolerance and settling-block inputs are checked only when steadying is on.
                    ' AbsoluteOnly needs absolute units, RelativeOnly needs a positive percentage,
                    ' and any other type needs both. For example, RelativeOnly with 0 % returns
                    ' Undefined, while 2 % passes on to the three block counts, each of which must
                    ' be positive.
                    If .UsePulsationSteadying Then
                        Select Case .AllowedMismatchAvgPressure_ToleranceType
                            Case ComponentData.PFAParamsStruct.ToleranceType.AbsoluteOnly
                                If Not CommonStrings.UnitsExist(.AllowedMismatchAvgPressure_Absolute_Units) Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                            Case ComponentData.PFAParamsStruct.ToleranceType.RelativeOnly
                                If Not .AllowedMismatchAvgPressure_Relative > 0 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                            Case Else
                                If Not CommonStrings.UnitsExist(.AllowedMismatchAvgPressure_Absolute_Units) Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                                If Not .AllowedMismatchAvgPressure_Relative > 0 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                        End Select
                        If Not .MaximumSettlingBlocks > 0 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                        If Not .SuccessiveSettlingBlocksRequired > 0 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                        If Not .RevolutionsOrStepsPerSettlingBlock > 0 Then Return Global.CodeBase.AnalysisSetup.Status.Undefined
                    End If

            End Select


            ' Reached when every check for the current mode passed, or when the mode matches none
            ' of the listed cases.
            Return Global.CodeBase.AnalysisSetup.Status.Defined


        End With


    End Function

    ''' <summary>
    ''' Pulls the shared parameters back into the local copy, discarding local edits not yet
    ''' transferred. Unlike the constructor, it does not re-check the pulse-location tag.
    ''' </summary>
    Friend Sub SyncInternalData()
        'Sync the local copy to the Datamodule object structure
        Me.localPFAParameters.CopyMeFrom(ComponentData.PFAParameters)
    End Sub

End Class
End Namespace
