Option Strict Off
Option Explicit On
Imports NationalInstruments.Analysis.Dsp.Filters
Imports System.Math
Imports System.IO
Imports DevExpress.XtraSpreadsheet.Model
Imports DevExpress.XtraSpreadsheet.Commands
Imports System.Threading.Tasks
Imports System.Threading
Partial Module SolverTransient_Mod

    Partial Friend Class PipeAndSectionTable
        Inherits List(Of PipeAndSection)
        'The purpose of this class is to organize the pipe and sections that need to be looped through
        'to calculate interior pipe sections

        Public Sub DivideSections()
            'Purpose of this method is to create an array of starting and ending pipes/sections for each thread
            '*** each thread will calculate the interior pipe nodes between start and end pipe/section

            ReDim PipeAndSectionStarts(ComponentData.TransientControl.NumPipeCalcThreads - 1)
            ' Both arrays hold one entry per calculation thread, so their lengths equal
            ' NumPipeCalcThreads.
            ReDim PipeAndSectionEnds(ComponentData.TransientControl.NumPipeCalcThreads - 1)


            'Count - 1 is needed because the final characteristic solutions do not occur within a pipe 
            'section, but rather at the boundary
            Dim DividedSectionLength As Integer = (Count - 1) / ComponentData.TransientControl.NumPipeCalcThreads
            'one thread for every available processor core

            Dim nStart As Integer = 0
            ' Entry indices are inclusive, so the first thread covers list entries 0 through
            ' DividedSectionLength.
            Dim nEnd As Integer = DividedSectionLength

            Try
                For n As Integer = 0 To ComponentData.TransientControl.NumPipeCalcThreads - 1


                    Dim NewPipeAndSectionStart As PipeAndSection
                    NewPipeAndSectionStart.PipeIndex = Me(nStart).PipeIndex
                    NewPipeAndSectionStart.SectionIndex = Me(nStart).SectionIndex

                    PipeAndSectionStarts(n) = NewPipeAndSectionStart

                    Dim NewPipeAndSectionEnd As PipeAndSection
                    NewPipeAndSectionEnd.PipeIndex = Me(nEnd).PipeIndex
                    NewPipeAndSectionEnd.SectionIndex = Me(nEnd).SectionIndex
                    PipeAndSectionEnds(n) = NewPipeAndSectionEnd

                    nStart = nEnd + 1
                    nEnd += DividedSectionLength

                    'NOTE: the end of the last thread may not be exactly equal to the 
                    'ending of the previous
                    If nEnd >= Count - 1 Then
                        nEnd = Count - 1
                    End If

                Next

            Catch ex As Exception
                ' An index past the end of the list raises an exception and ends the loop early.
                ' With a single entry, the last thread's start is pointed at that entry so both of
                ' its ends name the same section.
                If Count = 1 Then

                    PipeAndSectionStarts(ComponentData.TransientControl.NumPipeCalcThreads - 1).PipeIndex = Me(Count - 1).PipeIndex
                    PipeAndSectionStarts(ComponentData.TransientControl.NumPipeCalcThreads - 1).SectionIndex = Me(Count - 1).SectionIndex
                End If
            End Try

            'this should ensure that the last thread will end at the last section on the network
            'change this if modifying loop that divides sections for parallel processes
            PipeAndSectionEnds(ComponentData.TransientControl.NumPipeCalcThreads - 1).PipeIndex = Me(Count - 1).PipeIndex
            PipeAndSectionEnds(ComponentData.TransientControl.NumPipeCalcThreads - 1).SectionIndex = Me(Count - 1).SectionIndex


        End Sub

        Public Overrides Function ToString() As String
            Dim sAns As String = ""

            'Print array sizes
            sAns = "" & LanguageObj.GetLangString(LangGroupEnum.langgroupSOLUTION_INFO, "Pipe and Section Divisions (flow and pressure calculations)") & " - " & LanguageObj.GetLangString(LangGroupEnum.langgroupGENERAL, "Pipes") & " = " & MaxPipeIndex & ", " & LanguageObj.GetLangString(LangGroupEnum.langgroupGENERAL, "Sections") & " = " & PipeAndSections.Count & vbCrLf
            'NOTE: PipeAndSectionStarts() array is the same size as the PipeAndSectionEnds() array for all current implementations

            For n As Integer = 0 To PipeAndSectionStarts.Length - 1
                ' This line reads PipeAndSectionEnds with the index from PipeAndSectionStarts, so
                ' the two arrays must have the same length.
                sAns &= "     t" & n + 1 & " - " & LanguageObj.GetLangString(LangGroupEnum.langgroupGENERAL, "Pipe") & " " & PipeObj(PipeAndSectionStarts(n).PipeIndex).Number.ToString & " s(" & PipeAndSectionStarts(n).SectionIndex.ToString & ")  " & LanguageObj.GetLangString(LangGroupEnum.langgroupGENERAL, "to") & " " & LanguageObj.GetLangString(LangGroupEnum.langgroupGENERAL, "Pipe") & " " & PipeObj(PipeAndSectionEnds(n).PipeIndex).Number.ToString & " s(" & PipeAndSectionEnds(n).SectionIndex.ToString & ")" & vbCrLf
            Next

            'print pipe groups
            sAns = sAns & LanguageObj.GetLangString(LangGroupEnum.langgroupSOLUTION_INFO, "Pipe Divisions (characteristic line calculations)") & ":" & vbCrLf
            ' Each entry of pipeLists is the group of pipe indices handled by one thread, listed
            ' here by pipe number.
            For n As Integer = 0 To pipeLists.Count - 1

                Dim pipeNumbers As New List(Of Integer)
                For p As Integer = 0 To pipeLists(n).Count - 1
                    pipeNumbers.Add(PipeObj(pipeLists(n)(p)).Number)
                Next

                sAns &= "     t" & n + 1 & " - " & LanguageObj.GetLangString(LangGroupEnum.langgroupGENERAL, "Pipe") & ": " & String.Join(", ", pipeNumbers) & vbCrLf
            Next

            Return sAns
        End Function

    End Class

    ''' <summary>
    ''' Each instance updates one fixed list of pipes and signals its own event, so a caller can
    ''' wait on a whole batch.
    ''' </summary>
    Friend Class PipeTransientUpdateR
        'class PipeTransientUpdate runs transient calculations for a local class state 
        'passes state to process transient changes

        Private mvarDoneEvent As ManualResetEvent  'the event signal
        Private mvarPipes As List(Of Integer) 'indices of the pipes to update

        Sub New(pipes As List(Of Integer), doneEvent As ManualResetEvent)
            mvarPipes = pipes
            mvarDoneEvent = doneEvent
        End Sub

        Friend Sub ThreadPoolCallBack(ByVal threadContext As Object)

            ' The context must be a boxed Integer, or the cast throws before any pipe is updated.
            Dim threadIndex As Integer = CType(threadContext, Integer)
            UpdatePipes(mvarPipes)

            ' The event is set only after every pipe in the list has returned from
            ' TransientUpdate.
            mvarDoneEvent.Set() 'signal that work for this transient calculations is finished
        End Sub

        Private Sub UpdatePipes(pipes As List(Of Integer))

            For Each iPipe As Integer In pipes
                PipeObj(iPipe).TransientUpdate()
            Next
        End Sub

    End Class

    Friend Class PipeCalcR
        'class PipeCalcR calculates the interior section pressures and flows
        'for a range of pipes and sections, storing the range and the current step

        Private mvarCurrentStep As Integer
        Private mvarPipeStart As Integer
        Private mvarPipeEnd As Integer
        Private mvarSecStart As Integer
        Private mvarSecEnd As Integer

        Friend ReadOnly Property CurrentStep() As Integer
            Get
                Return mvarCurrentStep
            End Get
        End Property
        Friend ReadOnly Property PipeStart() As Integer
            Get
                Return mvarPipeStart
            End Get
        End Property
        Friend ReadOnly Property PipeEnd() As Integer
            Get
                Return mvarPipeEnd
            End Get
        End Property
        Friend ReadOnly Property SectionStart() As Integer
            Get
                Return mvarSecStart
            End Get
        End Property
        Friend ReadOnly Property SectionEnd() As Integer
            Get
                Return mvarSecEnd
            End Get
        End Property
        Private mvarDoneEvent As ManualResetEvent  'the event signal

        ''' <summary>
        ''' The pipe and section bounds are inclusive. CurrentStep parity decides which sections a
        ''' scalar grid solves.
        ''' </summary>
        Public Sub New(CurrentStep As Integer, iPipeStart As Integer, iPipeEnd As Integer, iSectionStart As Integer, iSectionEnd As Integer, doneEvent As ManualResetEvent)
            'mvarCurrentStep incremented each step in PipeCalc
            ' it is used to alternate the sections updated on a scalar grid
            'iPipeStart: pipe thread starts on in the PipeList()
            mvarPipeStart = iPipeStart
            'iPipeEnd: pipe thread ends on in the PipeList()
            mvarPipeEnd = iPipeEnd
            'iSectionStart: section thread starts on in the PipeList(Pipe).Section() i.e. PipeList(Pipe).Section(SectionStart)
            mvarSecStart = iSectionStart
            'iSectionEnd: section thread ends on in the PipeList(Pipe).Section() i.e. PipeList(Pipe).Section(SectionEnd)
            mvarSecEnd = iSectionEnd
            mvarDoneEvent = doneEvent
            mvarCurrentStep = CurrentStep
        End Sub

        Friend Sub ThreadPoolCallBack(ByVal threadContext As Object)

            Dim threadIndex As Integer = CType(threadContext, Integer)
            PipeCalcRange(mvarCurrentStep, mvarPipeStart, mvarPipeEnd, mvarSecStart, mvarSecEnd)

            ' The event is set only after the whole range has been calculated.
            mvarDoneEvent.Set() 'signal that work for these calculations is finished
        End Sub

        Private Sub PipeCalcRange(ByRef CurrentStep As Long, ByVal startpipe As Integer, ByVal endpipe As Integer, ByVal startsect As Integer, ByVal endsect As Integer)

            Dim iPipe As Integer
            Dim iSection As Long

            Dim CpSec, CMSec, BPSec, BMSec As Double
            Dim BV, BB, dtrp, A, B As Double

            Dim SecIncrement As Long
            Dim bSolutionStartPoint As Long
            Dim bSolutionEndPoint As Long
            For iPipe = startpipe To endpipe
                Dim pPipe As Pipe_Cls = PipeObj(iPipe)
                SecIncrement = 1
                If pPipe.PartialPipeStatus <= PropCurveEndPostionEnum.NOPartialSectionInPlay Then
                    'first do interior nodes all pipe sections
                    bSolutionStartPoint = 1
                    bSolutionEndPoint = pPipe.NSections - 1

                    If ComponentData.SectioningData.SolutionGridType = SectionData.SolutionGridTypeEnum.SCALARGRID Then
                        'SCALARGRID only updates every other section at a time
                        SecIncrement = 2
                        ' On a scalar grid the step parity picks the sections. With NSections = 6,
                        ' an even step solves sections 2 and 4, and an odd step solves 1, 3 and 5.
                        If CommonNumbers.IsEvenNumber(CurrentStep) Then
                            bSolutionStartPoint = 2
                            bSolutionEndPoint = pPipe.NSections - 2
                        Else
                            bSolutionStartPoint = 1
                            bSolutionEndPoint = pPipe.NSections - 1
                        End If
                    End If

                Else

                    'partial pipe - update just the section along the liquid level line
                    If pPipe.EndPointHighElevation = Pipe_Cls.EndPointTypeEnum.HighElevationIsEndPoint Then
                        ' The high end holds the free surface, so only the liquid side of the
                        ' level station is solved here. The gas side is filled after the section
                        ' loop.
                        bSolutionStartPoint = pPipe.CurrentLiquidLevelStation + 1
                        bSolutionEndPoint = pPipe.NSections - 1
                    Else
                        bSolutionStartPoint = 1
                        bSolutionEndPoint = pPipe.CurrentLiquidLevelStation - 1
                    End If

                End If

                ' The first pipe of the range always starts at startsect, replacing the parity or
                ' liquid-level start worked out above. On a scalar grid with step 2, startsect
                ' therefore sets which sections of that pipe are solved.
                If startpipe = iPipe Then
                    bSolutionStartPoint = startsect
                End If

                ' The last pipe of the range is only capped at endsect. A pipe end that is already
                ' below endsect is kept. Both bounds are inclusive.
                If endpipe = iPipe Then
                    If bSolutionEndPoint > endsect Then
                        bSolutionEndPoint = endsect
                    End If
                End If

                For iSection = bSolutionStartPoint To bSolutionEndPoint Step SecIncrement
                    GetCharacteristicConstants(iPipe, iSection, iPipe, iSection, CpSec, CMSec, BPSec, BMSec)

                    Select Case ActiveCavitationModel
                        Case cavitationModelEnum.cavitationModelNone
                            'No need for a section model because section model would act identically

                            pPipe.PStagSecNew(iSection) = InteriorPipePressure(CpSec, CMSec, BPSec, BMSec, 0)
                            pPipe.FlowUpSecNew(iSection) = InteriorPipeFlow(CpSec, CMSec, BPSec, BMSec, 0)
                            ' With no cavity volume between them, the upstream and downstream
                            ' flows at a section are equal.
                            pPipe.FlowDnSecNew(iSection) = pPipe.FlowUpSecNew(iSection)

                        Case cavitationModelEnum.cavitationModelFillingDraining
                            ' Only sections listed in this pipe's gas-bubble dictionary use the
                            ' gas pressure. All other sections are solved as liquid.
                            If GlobalDeclarations.PipeObj(iPipe).Dictionary_GasBubbleIndexAtSection.ContainsKey(iSection) Then

                                Dim bContToLeft As Boolean = True
                                If GasBubbleObject(GlobalDeclarations.PipeObj(iPipe).Dictionary_GasBubbleIndexAtSection.Item(iSection)).GasStationContainsInterface(iPipe, iSection, bContToLeft) Then

                                    pPipe.PStagSecNew(iSection) = GasBubbleObject(GlobalDeclarations.PipeObj(iPipe).Dictionary_GasBubbleIndexAtSection.Item(iSection)).Current_GasPressurePSIA
                                    pPipe.FlowUpSecNew(iSection) = MP(GasBubbleObject(GlobalDeclarations.PipeObj(iPipe).Dictionary_GasBubbleIndexAtSection.Item(iSection)).Current_GasPressurePSIA, iPipe, iSection, False)
                                    pPipe.FlowDnSecNew(iSection) = pPipe.FlowUpSecNew(iSection)
                                Else
                                    ' The left-side check is made first. The flag is set to False
                                    ' here so the second call tests the right side.
                                    bContToLeft = False
                                    If GasBubbleObject(GlobalDeclarations.PipeObj(iPipe).Dictionary_GasBubbleIndexAtSection.Item(iSection)).GasStationContainsInterface(iPipe, iSection, bContToLeft) Then

                                        pPipe.PStagSecNew(iSection) = GasBubbleObject(GlobalDeclarations.PipeObj(iPipe).Dictionary_GasBubbleIndexAtSection.Item(iSection)).Current_GasPressurePSIA
                                        pPipe.FlowUpSecNew(iSection) = MM(GasBubbleObject(GlobalDeclarations.PipeObj(iPipe).Dictionary_GasBubbleIndexAtSection.Item(iSection)).Current_GasPressurePSIA, iPipe, iSection, False)
                                        pPipe.FlowDnSecNew(iSection) = pPipe.FlowUpSecNew(iSection)

                                    Else
                                        ' Neither side holds an interface, so the section is
                                        ' inside the bubble. It takes the gas pressure and has no
                                        ' flow.
                                        pPipe.PStagSecNew(iSection) = GasBubbleObject(GlobalDeclarations.PipeObj(iPipe).Dictionary_GasBubbleIndexAtSection.Item(iSection)).Current_GasPressurePSIA
                                        pPipe.FlowUpSecNew(iSection) = 0
                                        pPipe.FlowDnSecNew(iSection) = 0
                                    End If

                                End If
                            Else
                                pPipe.PStagSecNew(iSection) = InteriorPipePressure(CpSec, CMSec, BPSec, BMSec, 0)
                                pPipe.FlowUpSecNew(iSection) = InteriorPipeFlow(CpSec, CMSec, BPSec, BMSec, 0)
                                pPipe.FlowDnSecNew(iSection) = pPipe.FlowUpSecNew(iSection)

                            End If


                        Case cavitationModelEnum.cavitationModelDGCM
                            ' This is a Double division, so BPSec + BMSec = 0 yields infinity rather
                            ' than an exception.
                            BB = 1 / (BPSec + BMSec)

                            ' PInteriorNew is the liquid-only pressure. It feeds the A and B
                            ' coefficients and the vapour-pressure crossing test below.
                            pPipe.PInteriorNew(iSection) = InteriorPipePressure(CpSec, CMSec, BPSec, BMSec, 0)

                            BV = BVCalc(pPipe.VVSecOld(iSection), pPipe.rho, (pPipe.FlowDnSecOld(iSection) - pPipe.FlowUpSecOld(iSection)))
                            A = BPSec * BMSec * BB * BV - pPipe.vp(pPipe.ThermalCodeNum) - pPipe.PInteriorNew(iSection)
                            B = -BPSec * BMSec * BB * (BV * pPipe.vp(pPipe.ThermalCodeNum) + pPipe.RTM(iSection) * pPipe.rho / (DeltaTime * PSI)) + pPipe.vp(pPipe.ThermalCodeNum) * pPipe.PInteriorNew(iSection)

                            pPipe.PStagSecNew(iSection) = PressureCalcDGCM(A, B, pPipe.vp(pPipe.ThermalCodeNum))

                            pPipe.FlowUpSecNew(iSection) = MP(pPipe.PStagSecNew(iSection), iPipe, iSection, False)
                            pPipe.FlowDnSecNew(iSection) = MM(pPipe.PStagSecNew(iSection), iPipe, iSection, False)

                            'added C.C.5 Modfication
                            If pPipe.PInteriorNew(iSection) < pPipe.vp(pPipe.ThermalCodeNum) And pPipe.PInteriorOld(iSection) > pPipe.vp(pPipe.ThermalCodeNum) Then
                                ' The interior pressure fell through vapour pressure during this
                                ' step, so the cavity only grows for the part of the step after
                                ' the crossing. For example, with vp = 0.5, new pressure = -1.5
                                ' and old interior pressure = 3.5, dtrp = 2 / 5 = 0.4 of DeltaTime.
                                dtrp = (pPipe.vp(pPipe.ThermalCodeNum) - pPipe.PInteriorNew(iSection)) / (pPipe.PInteriorOld(iSection) - pPipe.PInteriorNew(iSection)) * DeltaTime

                                pPipe.VVSecNew(iSection) = pPipe.VVSecOld(iSection) + (dtrp * PSI / pPipe.rho) * (pPipe.FlowDnSecNew(iSection) - pPipe.FlowUpSecNew(iSection))
                            Else
                                ' Outside a crossing, the cavity volume change weights new and old
                                ' net outflow by PSI and (1 - PSI).
                                pPipe.VVSecNew(iSection) = pPipe.VVSecOld(iSection) + (DeltaTime / pPipe.rho) * (PSI * (pPipe.FlowDnSecNew(iSection) - pPipe.FlowUpSecNew(iSection)) + (1 - PSI) * (pPipe.FlowDnSecOld(iSection) - pPipe.FlowUpSecOld(iSection)))
                            End If


                            If pPipe.VVSecNew(iSection) <= 0 Then pPipe.VVSecNew(iSection) = pPipe.RTM(iSection) / (pPipe.PStagSecNew(iSection) - pPipe.vp(pPipe.ThermalCodeNum))

                        Case cavitationModelEnum.cavitationModelDVCM
                            ' No cavity last step, so the section is first solved as liquid. It is
                            ' only switched to the vapour-pressure solution if its static pressure
                            ' drops below vp.
                            If pPipe.VVSecOld(iSection, False) <= 0 Then

                                pPipe.PStagSecNew(iSection) = InteriorPipePressure(CpSec, CMSec, BPSec, BMSec, 0)
                                pPipe.FlowDnSecNew(iSection) = InteriorPipeFlow(CpSec, CMSec, BPSec, BMSec, 0)

                                pPipe.FlowUpSecNew(iSection) = pPipe.FlowDnSecNew(iSection)

                                If GetStaticPressure(iPipe, iSection, pPipe.vp(pPipe.ThermalCodeNum), False) < pPipe.vp(pPipe.ThermalCodeNum) Then

                                    pPipe.FlowUpSecNew(iSection) = MP(pPipe.vp(pPipe.ThermalCodeNum), iPipe, iSection, True)
                                    pPipe.FlowDnSecNew(iSection) = MM(pPipe.vp(pPipe.ThermalCodeNum), iPipe, iSection, True)
                                    pPipe.PStagSecNew(iSection) = GetStagnationPressure(pPipe.vp(pPipe.ThermalCodeNum), iPipe, iSection)
                                    ' A new cavity starts from zero and takes half of DeltaTime
                                    ' times SumVol of the old and new flows.
                                    pPipe.VVSecNew(iSection) = 0.5 * DeltaTime * SumVol(pPipe.FlowUpSecOld(iSection), pPipe.FlowUpSecNew(iSection), pPipe.FlowDnSecOld(iSection), pPipe.FlowDnSecNew(iSection), pPipe.rho)

                                End If

                            Else
                                'Flow calculations simply based on pressure upstream and downstream
                                pPipe.FlowUpSecNew(iSection) = MP(pPipe.vp(pPipe.ThermalCodeNum), iPipe, iSection, True)
                                pPipe.FlowDnSecNew(iSection) = MM(pPipe.vp(pPipe.ThermalCodeNum), iPipe, iSection, True) 'FlowDn variable name becomes a useful flow rate (down stream in the code)
                                'Conservation of volume
                                pPipe.PStagSecNew(iSection) = GetStagnationPressure(pPipe.vp(pPipe.ThermalCodeNum), iPipe, iSection)
                                ' An existing cavity holds the section at vapour pressure, and its
                                ' volume is carried forward from the old volume.
                                pPipe.VVSecNew(iSection) = pPipe.VVSecOld(iSection) + 0.5 * DeltaTime * SumVol(pPipe.FlowUpSecOld(iSection), pPipe.FlowUpSecNew(iSection), pPipe.FlowDnSecOld(iSection), pPipe.FlowDnSecNew(iSection), pPipe.rho)
                                ' The cavity has collapsed. The volume is reset to OOON_VV and the
                                ' section is re-solved as liquid, with the pressure clamped to
                                ' vapour again if the static pressure is still below vp.
                                If pPipe.VVSecNew(iSection) <= 0 Then
                                    'Calculate a pressure which corresponds to thermal volume
                                    pPipe.VVSecNew(iSection) = OOON_VV
                                    pPipe.PStagSecNew(iSection) = InteriorPipePressure(CpSec, CMSec, BPSec, BMSec, 0)
                                    pPipe.FlowDnSecNew(iSection) = InteriorPipeFlow(CpSec, CMSec, BPSec, BMSec, 0) 'FlowDn variable becomes a usefull flow rate
                                    pPipe.FlowUpSecNew(iSection) = pPipe.FlowDnSecNew(iSection)
                                    If GetStaticPressure(iPipe, iSection, pPipe.vp(pPipe.ThermalCodeNum), False) < pPipe.vp(pPipe.ThermalCodeNum) Then pPipe.PStagSecNew(iSection) = GetStagnationPressure(pPipe.vp(pPipe.ThermalCodeNum), iPipe, iSection)

                                End If
                            End If
                    End Select
                Next

                ' For a partial pipe, the sections on the side of the liquid level that was not
                ' solved above are filled as empty. They get OOON_VV, the moving-boundary pressure
                ' and zero flow.
                If Not (pPipe.PartialPipeStatus < PropCurveEndPostionEnum.PartialSectionInPlayNotBC) Then
                    'pipe is partial pipe section along the liquid level line
                    If pPipe.EndPointHighElevation = Pipe_Cls.EndPointTypeEnum.HighElevationIsEndPoint Then

                        bSolutionStartPoint = 1
                        bSolutionEndPoint = pPipe.CurrentLiquidLevelStation - 1
                    Else

                        bSolutionStartPoint = pPipe.CurrentLiquidLevelStation + 1
                        bSolutionEndPoint = pPipe.NSections - 1
                    End If

                    For iSection = bSolutionStartPoint To bSolutionEndPoint
                        pPipe.VVSecNew(iSection) = OOON_VV
                        pPipe.PStagSecNew(iSection) = pPipe.PressureAtMovingBoundary 'this is important for plotting the gas bubble P components
                        pPipe.FlowDnSecNew(iSection) = 0
                        pPipe.FlowUpSecNew(iSection) = 0
                    Next

                    ' The interface section is set only when the liquid level lies strictly inside
                    ' the pipe. Its pressure is fixed to the moving-boundary value and its flow
                    ' comes from a single characteristic, MM or MP, chosen by which end is high.
                    If (pPipe.CurrentLiquidLevelStation > 0) And (pPipe.CurrentLiquidLevelStation < pPipe.NSections) Then
                        pPipe.PStagSecNew(pPipe.CurrentLiquidLevelStation) = pPipe.PressureAtMovingBoundary
                        If pPipe.EndPointHighElevation = Pipe_Cls.EndPointTypeEnum.HighElevationIsEndPoint Then
                            pPipe.FlowDnSecNew(pPipe.CurrentLiquidLevelStation) = MM(pPipe.PressureAtMovingBoundary, iPipe, pPipe.CurrentLiquidLevelStation, False)
                            pPipe.FlowUpSecNew(pPipe.CurrentLiquidLevelStation) = pPipe.FlowDnSecNew(pPipe.CurrentLiquidLevelStation)
                        Else
                            pPipe.FlowUpSecNew(pPipe.CurrentLiquidLevelStation) = MP(pPipe.PressureAtMovingBoundary, iPipe, pPipe.CurrentLiquidLevelStation, False)
                            pPipe.FlowDnSecNew(pPipe.CurrentLiquidLevelStation) = pPipe.FlowUpSecNew(pPipe.CurrentLiquidLevelStation)
                        End If
                    End If
                End If


            Next

        End Sub

    End Class

    Friend Class ConnectorLink

        'purpose is to store what links have been 'cached', pipe indicies and junctions
        Friend Property LinkType() As ConnectorLinkTypes

        Friend Enum ConnectorLinkTypes
            Unknown
            Series
            BranchAllConnectors
            BranchMixed
            Complex
            Forbidden
        End Enum

        ''' <summary>
        ''' These list properties start as Nothing and are not created by this class.
        ''' </summary>
        Friend Property PipeIndicies() As List(Of Integer)
        Friend Property JctIndicies() As List(Of Integer)
        Friend Property InternalBranchJcts() As List(Of Integer)
        Friend Property GroupNumber() As Integer
        Friend Property ConnectorCount() As Integer
        Friend Property JunctionCount() As Integer
        Friend Property NumberOfVariables() As Integer
        Friend Property ProblemMessages() As List(Of String)

    End Class

End Module
