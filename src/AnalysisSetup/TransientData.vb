Namespace AnalysisSetup

    ''' <summary>
    ''' The transient section of the analysis setup: the simulation duration and the cavitation and
    ''' filling/draining settings, kept as a copy of the model's TransientControl. The cavitation
    ''' panel writes TransientControl itself and then calls SyncInternalData; the artificial-transient
    ''' settings belong to MiscData, so this section never hands those on.
    ''' </summary>
    Partial Friend Class TransientData
        Inherits DataSection

        ''' <summary>The copy of the model's transient settings.</summary>
        Friend LocalTransientControl As ComponentData.TransientControlStyle

        ''' <summary>Starts from the model's settings.</summary>
        Sub New()
            MyBase.New()
            SyncInternalData()
        End Sub

        ''' <summary>Copies the model's TransientControl into this section.</summary>
        Friend Sub SyncInternalData()
            LocalTransientControl = ComponentData.TransientControl
        End Sub

        Friend Overrides Sub CopyMeFrom(ByVal DataIn As DataSection, Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP)
            Dim Other = TryCast(DataIn, TransientData)
            If Other IsNot Nothing Then LocalTransientControl = Other.LocalTransientControl
        End Sub

        Friend Overrides Function IsEquivalentTo(ByVal DataIn As DataSection, Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP) As Boolean
            Return TryCast(DataIn, TransientData) IsNot Nothing AndAlso GetMyDifferencesListRelativeTo(DataIn, SubSection).Length = 0
        End Function

        ''' <summary>
        ''' One line per setting that differs from DataIn's (DataIn's value first): the duration, the
        ''' cavitation model, and the inputs of the model chosen here.
        ''' </summary>
        Friend Overrides Function GetMyDifferencesListRelativeTo(ByVal DataIn As DataSection, Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP) As System.Text.StringBuilder
            Dim Differences As New System.Text.StringBuilder
            Dim Other = TryCast(DataIn, TransientData)
            If Other Is Nothing Then Return Differences
            Dim AsIs = Other.LocalTransientControl
            Dim ToBe = LocalTransientControl
            Dim Compare = Sub(Label As String, A As Object, B As Object)
                              If Not Object.Equals(A, B) Then Differences.AppendLine(GetDifferenceStringForInput(Label, A, B))
                          End Sub
            If SubSection = Section.ALL_SECTIONS_IN_GROUP Or SubSection = Section.SimulationDuration Then
                Compare("Start Time", AsIs.StartTimeSeconds & " sec", ToBe.StartTimeSeconds & " sec")
                Compare("Stop Time", AsIs.StopTimeSeconds & " sec", ToBe.StopTimeSeconds & " sec")
            End If
            If SubSection <> Section.ALL_SECTIONS_IN_GROUP Then Return Differences
            Compare("Cavitation Model", GetCavitationModelText(AsIs.CavitationModel), GetCavitationModelText(ToBe.CavitationModel))
            If AsIs.CavitationModel <> ToBe.CavitationModel Then Return Differences
            Select Case ToBe.CavitationModel
                Case cavitationModelEnum.cavitationModelDVCM
                    Compare("Psi", AsIs.PSI, ToBe.PSI)
                Case cavitationModelEnum.cavitationModelDGCM
                    Compare("Psi", AsIs.PSI, ToBe.PSI)
                    Compare("Initial Void Fraction", AsIs.VoidFraction, ToBe.VoidFraction)
                    Compare("Void Fraction Reference Pressure", AsIs.VoidFractionReferencePressure & " " & AsIs.VoidFractionReferencePressureUnits, ToBe.VoidFractionReferencePressure & " " & ToBe.VoidFractionReferencePressureUnits)
                Case cavitationModelEnum.cavitationModelFillingDraining
                    Compare("Gas Molecular Weight", AsIs.FillingGasMolecularWeight, ToBe.FillingGasMolecularWeight)
                    Compare("Gas Isentropic Expansion Factor", AsIs.FillingGasIsentropicExpansionFactor, ToBe.FillingGasIsentropicExpansionFactor)
                    Compare("Gas Polytropic Constant", AsIs.FillingGasPolytropicConstant, ToBe.FillingGasPolytropicConstant)
                    Compare("Pressure Tolerance Type", AsIs.GetFillingATRToleranceTypeString(AsIs.FillingATRPressureTolType), ToBe.GetFillingATRToleranceTypeString(ToBe.FillingATRPressureTolType))
                    Compare("Absolute Pressure Tolerance", AsIs.FillingATRPressureAbsTol & " " & AsIs.FillingATRPressureAbsTolUnits, ToBe.FillingATRPressureAbsTol & " " & ToBe.FillingATRPressureAbsTolUnits)
                    Compare("Relative Pressure Tolerance", AsIs.FillingATRPressureRelTol & " %", ToBe.FillingATRPressureRelTol & " %")
                    Compare("Maximum Number of Blocks", AsIs.FillingATRMaxNumberBlocks, ToBe.FillingATRMaxNumberBlocks)
                    Compare("Time Steps per Block", AsIs.FillingATRTimeStepsPerBlock, ToBe.FillingATRTimeStepsPerBlock)
                    Compare("Successive Blocks Required", AsIs.FillingATRSuccessiveBlocksRequired, ToBe.FillingATRSuccessiveBlocksRequired)
                    Compare("Halt if No Steady State Found", AsIs.FillingATRHaltIfNoSteadyFound, ToBe.FillingATRHaltIfNoSteadyFound)
            End Select
            Return Differences
        End Function

        ''' <summary>
        ''' Writes this section's settings (duration, cavitation, filling/draining) into the model's
        ''' TransientControl; the artificial-transient settings there are left to MiscData.
        ''' </summary>
        Friend Overrides Sub TransferDataToExternalObjects(Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP)
            Dim Model = ComponentData.TransientControl
            Dim Updated = LocalTransientControl
            Updated.StopOnArtificialTransient = Model.StopOnArtificialTransient
            Updated.ArtificialTransientCriteria = Model.ArtificialTransientCriteria
            Updated.ArtificialTransientMinFlowCriteria = Model.ArtificialTransientMinFlowCriteria
            Updated.ArtificialTransientMinFlowCriteriaUnits = Model.ArtificialTransientMinFlowCriteriaUnits
            ComponentData.TransientControl = Updated
        End Sub

        ''' <summary>
        ''' SimulationDuration: Defined when the stop time is after the start time. ALL_SECTIONS_IN_GROUP:
        ''' Undefined when the duration is, or when the chosen cavitation model lacks an input it needs
        ''' (the ranges the cavitation panel checks); otherwise Defined.
        ''' </summary>
        Friend Overrides Function Status(Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP) As Status
            With LocalTransientControl
                Dim DurationStatus = If(.StopTimeSeconds > .StartTimeSeconds, AnalysisSetup.Status.Defined, AnalysisSetup.Status.Undefined)
                If SubSection = Section.SimulationDuration Then Return DurationStatus
                If DurationStatus = AnalysisSetup.Status.Undefined Then Return AnalysisSetup.Status.Undefined
                Select Case .CavitationModel
                    Case cavitationModelEnum.cavitationModelDVCM
                        If .PSI <= 0 Or .PSI > 1 Then Return AnalysisSetup.Status.Undefined
                    Case cavitationModelEnum.cavitationModelDGCM
                        If .PSI <= 0 Or .PSI > 1 Then Return AnalysisSetup.Status.Undefined
                        If .VoidFraction <= 0 Or .VoidFraction > 1 Then Return AnalysisSetup.Status.Undefined
                        If .VoidReferencePressurePSIA <= 0 Then Return AnalysisSetup.Status.Undefined
                    Case cavitationModelEnum.cavitationModelFillingDraining
                        If .FillingGasMolecularWeight <= 0 Or .FillingGasIsentropicExpansionFactor <= 0 Or .FillingGasPolytropicConstant <= 0 Then Return AnalysisSetup.Status.Undefined
                End Select
            End With
            Return AnalysisSetup.Status.Defined
        End Function

    End Class

End Namespace
