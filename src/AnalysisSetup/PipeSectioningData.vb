' Holds an editable working set of pipe sectioning settings and per-pipe and per-junction
' transient output choices, read from the shared SectioningData, PipeObj and JctObj when built.
' Edits stay in this object until TransferDataToExternalObjects writes them back to those shared
' objects. CopyMeFrom, IsEquivalentTo and GetMyDifferencesListRelativeTo work between two
' instances, and both use the same three subsections: sectioning settings, pipe output stations
' and junction outputs. Status rates each subsection against defaults, and the two counting
' functions total the output that the current choices would produce.
Imports System.Text
Imports CodeBase.AnalysisSetup.ComponentData

Namespace AnalysisSetup
Class PipeSectioningData
    Inherits DataSection

    Friend LocalSectioningData As SectioningProperties
    Friend ControllingPipeIndex As Integer
    ''' <summary>
    ''' Keyed by pipe index 1 to MaxPipeIndex; Item1 is the pipe's transient output type and Item2
    ''' holds its five user-defined section values, with list position 0 matching
    ''' TransientOutputSectionsUser(1).
    ''' </summary>
    Friend PipeOutputStations As Dictionary(Of Integer, Tuple(Of Integer, List(Of Integer)))
    ''' <summary>
    ''' Keyed by junction index 1 to MaxJctIndex; the value says whether that junction's transient
    ''' output is switched on.
    ''' </summary>
    Friend JctOutputStations As Dictionary(Of Integer, Boolean)

    ''' <summary>
    ''' Takes a snapshot of the shared state, so later edits here do not touch PipeObj, JctObj or
    ''' SectioningData until they are transferred.
    ''' </summary>
    Sub New()

        ' Initialize the local sectioning objects
        LocalSectioningData.CopyMeFrom(SectioningData)
        ControllingPipeIndex = SectioningData.ControllingPipeIndex

        PipeOutputStations = New Dictionary(Of Integer, Tuple(Of Integer, List(Of Integer)))
        For i As Integer = 1 To MaxPipeIndex
            PipeOutputStations.Add(i, Tuple.Create(PipeObj(i).TransientOutputType, New List(Of Integer)))
            ' The five user options are appended in order, which fixes the 0-based list position
            ' to the 1-based option number.
            For iUDoption As Integer = 1 To 5
                PipeOutputStations(i).Item2.add(PipeObj(i).TransientOutputSectionsUser(iUDoption))
            Next
        Next

        JctOutputStations = New Dictionary(Of Integer, Boolean)
        For i As Integer = 1 To MaxJctIndex
            JctOutputStations.Add(i, JctObj(i).TransientOutput)
        Next
    End Sub
    ''' <summary>
    ''' Refreshes only the sectioning settings; ControllingPipeIndex and both output dictionaries
    ''' keep whatever they held.
    ''' </summary>
    Friend Sub SyncInternalData()
        LocalSectioningData.CopyMeFrom(SectioningData)
    End Sub

    ''' <summary>
    ''' Only the local settings change here; the zero time step reaches SectioningData when
    ''' TransferDataToExternalObjects runs.
    ''' </summary>
    Friend Sub ForceResection()
        ' This function forces resection in pre-processor program
        LocalSectioningData.TimeStep = 0 ' seconds
    End Sub

    ''' <summary>
    ''' Rebuilds both dictionaries from the current pipes and junctions and drops edits held here.
    ''' TotalNumberOfSections and TotalNumberOfJunctionParameters look up every index from 1 to
    ''' MaxPipeIndex and MaxJctIndex, so the keys must cover those bounds.
    ''' </summary>
    Friend Sub ResizeOutputStations()
        PipeOutputStations = New Dictionary(Of Integer, Tuple(Of Integer, List(Of Integer)))
        For i As Integer = 1 To MaxPipeIndex
            PipeOutputStations.Add(i, Tuple.Create(PipeObj(i).TransientOutputType, New List(Of Integer)))
            For iUDoption As Integer = 1 To 5
                PipeOutputStations(i).Item2.Add(PipeObj(i).TransientOutputSectionsUser(iUDoption))
            Next
        Next

        JctOutputStations = New Dictionary(Of Integer, Boolean)
        For i As Integer = 1 To MaxJctIndex
            JctOutputStations.Add(i, JctObj(i).TransientOutput)
        Next
    End Sub

    ''' <summary>
    ''' A source that is not a PipeSectioningData leaves this object unchanged, and SubSection is
    ''' not used, so every part is copied.
    ''' </summary>
    Friend Overrides Sub CopyMeFrom(ByVal SectioningDataIn As DataSection, Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP)
        Dim SectioningDataToCopyFrom As PipeSectioningData = TryCast(SectioningDataIn, PipeSectioningData)
        If SectioningDataToCopyFrom IsNot Nothing Then
            LocalSectioningData.CopyMeFrom(SectioningDataToCopyFrom.LocalSectioningData)
            ControllingPipeIndex = SectioningDataToCopyFrom.ControllingPipeIndex

            ' Clearing before adding makes the key sets match the source, which removes pipes or
            ' junctions the source lacks.
            PipeOutputStations.Clear()
            JctOutputStations.Clear()

            For Each Pair In SectioningDataToCopyFrom.PipeOutputStations
                PipeOutputStations.Add(Pair.Key, Pair.Value)
            Next
            For Each Pair In SectioningDataToCopyFrom.JctOutputStations
                JctOutputStations.Add(Pair.Key, Pair.Value)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns False for any source that is not a PipeSectioningData; otherwise only the requested
    ''' subsections are compared, and the first mismatch ends the check.
    ''' </summary>
    Friend Overrides Function IsEquivalentTo(ByVal SectioningDataIn As DataSection, Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP) As Boolean
        Dim SectioningDataThatIAmComparedTo As PipeSectioningData = TryCast(SectioningDataIn, PipeSectioningData)
        If SectioningDataThatIAmComparedTo IsNot Nothing Then
            With SectioningDataThatIAmComparedTo

                ' Only these five settings count; ControllingPipeIndex and TimeStep are not
                ' compared, so a ForceResection call alone does not make two instances differ.
                If SubSection = Section.PipeSectioning Or SubSection = Section.ALL_SECTIONS_IN_GROUP Then
                    If Not .LocalSectioningData.SearchMode = LocalSectioningData.SearchMode Then Return False
                    If Not .LocalSectioningData.UseStandardVariance = LocalSectioningData.UseStandardVariance Then Return False
                    If Not .LocalSectioningData.FixedSectionCount = LocalSectioningData.FixedSectionCount Then Return False
                    If Not .LocalSectioningData.FixedTimeStepSeconds = LocalSectioningData.FixedTimeStepSeconds Then Return False
                    If Not .LocalSectioningData.UserVariancePercent = LocalSectioningData.UserVariancePercent Then Return False
                End If

                If SubSection = Section.OutputStations Or SubSection = Section.ALL_SECTIONS_IN_GROUP Then
                    ' Equal counts plus every other key being present here means both dictionaries
                    ' hold the same set of pipes.
                    If Not .PipeOutputStations.Count = PipeOutputStations.Count Then Return False

                    For Each Pair In .PipeOutputStations
                        If Not PipeOutputStations.ContainsKey(Pair.Key) Then Return False
                        If Not PipeOutputStations(Pair.Key).Item1 = Pair.Value.Item1 Then Return False

                        ' User values are compared position by position over the other list's
                        ' length, which is five for lists built by this class.
                        For i As Integer = 0 To Pair.Value.Item2.Count - 1
                            If Not PipeOutputStations(Pair.Key).Item2(i) = Pair.Value.Item2(i) Then Return False
                        Next
                    Next
                End If

                If SubSection = Section.OutputJunctions Or SubSection = Section.ALL_SECTIONS_IN_GROUP Then
                    If Not .JctOutputStations.Count = JctOutputStations.Count Then Return False

                    For Each Pair In .JctOutputStations

                        If Not JctOutputStations.ContainsKey(Pair.Key) Then Return False
                        If Not JctOutputStations(Pair.Key) = Pair.Value Then Return False

                    Next
                End If

            End With
        Else
            Return False
        End If


        Return True
    End Function

    ''' <summary>
    ''' Treats the argument as the old state and this object as the new one. For example, a
    ''' FixedSectionCount of 10 in the argument and 12 here appends "Fixed Section Count changed
    ''' from:", "'10'", "to", "'12'" on separate lines. The result is empty for a non-matching type
    ''' or when nothing differs.
    ''' </summary>
    Friend Overrides Function GetMyDifferencesListRelativeTo(ByVal SectioningDataIn As DataSection, Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP) As StringBuilder

        Dim ListOfDifferences As New StringBuilder

        Dim SectioningDataThatIAmComparedTo As PipeSectioningData = TryCast(SectioningDataIn, PipeSectioningData)
        If SectioningDataThatIAmComparedTo IsNot Nothing Then
            With SectioningDataThatIAmComparedTo

                If SubSection = Section.PipeSectioning Or SubSection = Section.ALL_SECTIONS_IN_GROUP Then
                    If Not .LocalSectioningData.SearchMode = LocalSectioningData.SearchMode Then ListOfDifferences.AppendLine("Search Mode changed from: " & vbNewLine & "'" & .LocalSectioningData.GetSectioningSearchModeDisplayText(.LocalSectioningData.SearchMode) & "'" & vbNewLine & "to" & vbNewLine & "'" & LocalSectioningData.GetSectioningSearchModeDisplayText(LocalSectioningData.SearchMode) & "'")
                    If Not .LocalSectioningData.UseStandardVariance = LocalSectioningData.UseStandardVariance Then ListOfDifferences.AppendLine("Variance Source changed from: " & vbNewLine & "'" & If(.LocalSectioningData.UseStandardVariance, "Standard", "User Defined") & "'" & vbNewLine & "to" & vbNewLine & "'" & If(LocalSectioningData.UseStandardVariance, "Standard", "User Defined") & "'")
                    If Not .LocalSectioningData.FixedSectionCount = LocalSectioningData.FixedSectionCount Then ListOfDifferences.AppendLine("Fixed Section Count changed from: " & vbNewLine & "'" & .LocalSectioningData.FixedSectionCount.ToString & "'" & vbNewLine & "to" & vbNewLine & "'" & LocalSectioningData.FixedSectionCount.ToString & "'")
                    If Not .LocalSectioningData.FixedTimeStepSeconds = LocalSectioningData.FixedTimeStepSeconds Then ListOfDifferences.AppendLine("Fixed Time Step changed from: " & vbNewLine & "'" & .LocalSectioningData.FixedTimeStepSeconds.ToString & "'" & vbNewLine & "to" & vbNewLine & "'" & LocalSectioningData.FixedTimeStepSeconds.ToString & "'")
                    If Not .LocalSectioningData.UserVariancePercent = LocalSectioningData.UserVariancePercent Then ListOfDifferences.AppendLine("User Variance changed from: " & vbNewLine & "'" & .LocalSectioningData.UserVariancePercent.ToString & "'" & vbNewLine & "to" & vbNewLine & "'" & LocalSectioningData.UserVariancePercent.ToString & "'")
                End If

                If SubSection = Section.OutputStations Or SubSection = Section.ALL_SECTIONS_IN_GROUP Then
                    ' Station changes are summarised in one line, with no detail per pipe.
                    If Not IsEquivalentTo(SectioningDataThatIAmComparedTo, Section.OutputStations) Then ListOfDifferences.AppendLine("Output Stations Changed")
                End If

                If SubSection = Section.OutputJunctions Or SubSection = Section.ALL_SECTIONS_IN_GROUP Then
                    If Not IsEquivalentTo(SectioningDataThatIAmComparedTo, Section.OutputJunctions) Then ListOfDifferences.AppendLine("Output Junctions Changed")
                End If

            End With
        End If

        ' A non-empty list gets a leading blank line unless its text contains "Advanced Options".
        If ListOfDifferences.Length > 0 And Not ListOfDifferences.ToString.Contains("Advanced Options") Then ListOfDifferences.Insert(0, vbNewLine)
        Return ListOfDifferences
    End Function

    ''' <summary>
    ''' Writes the selected output subsections to the pipe and junction objects, and writes the
    ''' sectioning settings to SectioningData.
    ''' </summary>
    Friend Overrides Sub TransferDataToExternalObjects(Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP)

        Dim i As Integer

        If SubSection = Section.OutputStations Or SubSection = Section.ALL_SECTIONS_IN_GROUP Then
            For Each i In PipeOutputStations.Keys
                PipeObj(i).TransientOutputType = PipeOutputStations(i).Item1
                ' List position iSectionIndex - 1 feeds array slot iSectionIndex, so list entry 0
                ' goes to TransientOutputSectionsUser(1).
                For iSectionIndex As Integer = 1 To PipeOutputStations(i).Item2.Count
                    PipeObj(i).TransientOutputSectionsUser(iSectionIndex) = PipeOutputStations(i).Item2(iSectionIndex - 1)
                Next iSectionIndex
                ' Called per pipe only after its type and all user values are set, so it works
                ' from the pipe's final choices.
                PipeObj(i).SetupTransOutSections()
            Next
        End If

        If SubSection = Section.OutputJunctions Or SubSection = Section.ALL_SECTIONS_IN_GROUP Then
            ' Only junctions present as keys are written; junction objects outside the dictionary
            ' keep their setting.
            For Each i In JctOutputStations.Keys
                JctObj(i).TransientOutput = JctOutputStations(i)
            Next
        End If


        ' Runs for every SubSection value, including the output-only ones, so the sectioning
        ' settings are always written back.
        SectioningData.CopyMeFrom(LocalSectioningData)

    End Sub

    ''' <summary>
    ''' Only PipeSectioning can report OptionalUserDefined; the output subsections always report
    ''' OptionalDefault, and a steady analysis always rates sectioning as default.
    ''' </summary>
    Friend Overrides Function Status(Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP) As Status
        Select Case SubSection
            Case Section.PipeSectioning
                If FORMMDI.AnalysisType = analysisTypeEnum.analysisTypeSteady Then Return AnalysisSetup.Status.OptionalDefault

                Dim SectioningDataDefaults As New SectioningProperties
                LoadSectioningDefaults(SectioningDataDefaults)
                ' Only SearchMode and UseStandardVariance are compared with a freshly loaded set
                ' of defaults; the fixed counts, time step and user variance never change the
                ' status.
                If Not LocalSectioningData.SearchMode = SectioningDataDefaults.SearchMode Then Return AnalysisSetup.Status.OptionalUserDefined
                If Not LocalSectioningData.UseStandardVariance = SectioningDataDefaults.UseStandardVariance Then Return AnalysisSetup.Status.OptionalUserDefined
                Return AnalysisSetup.Status.OptionalDefault
            Case Section.OutputStations
                Return AnalysisSetup.Status.OptionalDefault
            Case Section.OutputJunctions
                Return AnalysisSetup.Status.OptionalDefault
            Case Section.ALL_SECTIONS_IN_GROUP
                Dim AllSectionsStatus As Status = AnalysisSetup.Status.Defined
                ' Steps through the enum by its numeric values, so it covers every Section member
                ' from PipeSectioning to OutputJunctions, and it skips any member that
                ' IsAnalysisSetupSectionValidForApp rejects.
                For SubSectionToCheck As Section = Section.PipeSectioning To Section.OutputJunctions
                    If IsAnalysisSetupSectionValidForApp(SubSectionToCheck) Then
                        ' The group becomes Undefined only when a subsection's status is outside
                        ' Blank, OptionalDefault and OptionalUserDefined. The three cases above
                        ' return only OptionalDefault or OptionalUserDefined.
                        If Not Me.Status(SubSectionToCheck) = AnalysisSetup.Status.Blank And Not Me.Status(SubSectionToCheck) = AnalysisSetup.Status.OptionalDefault And Not Me.Status(SubSectionToCheck) = AnalysisSetup.Status.OptionalUserDefined Then
                            AllSectionsStatus = AnalysisSetup.Status.Undefined
                        End If
                    End If
                Next
                Return AllSectionsStatus
        End Select

    End Function
    Private Function SectioningStatus_xStream() As Status
        Return AnalysisSetup.Status.Defined
    End Function
    ''' <summary>
    ''' With pfaAccessUse, every pipe counts NSections + 1 stations whatever its output choice; for
    ''' example, pipes of 10 and 4 sections give 11 + 5 = 16.
    ''' </summary>
    Friend Function TotalNumberOfSections() As Integer
        If FORMMDI.pfaAccess = pfaAccessEnum.pfaAccessUse Then
            Dim AllSectionsCount As Integer = 0
            For i As Integer = 1 To MaxPipeIndex
                AllSectionsCount += PipeObj(i).NSections + 1
            Next
            Return AllSectionsCount
        Else
            Dim Count As Integer = 0
            For i As Integer = 1 To MaxPipeIndex
                ' Otherwise the count follows each pipe's output type: AllStations adds NSections
                ' + 1, USDS adds 2, USDSMid and USMidDS each add 1, and USSaveOnly and any type
                ' not listed add nothing.
                Select Case PipeOutputStations(i).Item1
                    Case TransStations.AllStations
                        Count += PipeObj(i).NSections + 1
                    Case TransStations.USDS
                        Count += 2
                    Case TransStations.USDSMid
                        Count += 1
                    Case TransStations.USMidDS
                        Count += 1
                    Case TransStations.UDSelection
                        ' Counts the user entries greater than zero; for example, values 3, 0, 7,
                        ' 0, 0 add 2.
                        For iUDoption As Integer = 0 To 4
                            If PipeOutputStations(i).Item2(iUDoption) > 0 Then Count += 1
                        Next
                    Case TransStations.USSaveOnly
                        Continue For
                End Select
            Next
            Return Count
        End If
    End Function
    Friend Function TotalNumberOfJunctionParameters() As Integer
        'returns total number of junction parameters currently being output

        Dim Count As Integer = 0
        For i As Integer = 1 To MaxJctIndex
            ' For example, two enabled junctions whose types report 3 and 4 outputs give 7;
            ' disabled junctions add nothing.
            If JctOutputStations(i) Then Count += JctObj(i).SpecificJunctionType.NumTransientOutput
        Next
        Return Count
    End Function
End Class
End Namespace
