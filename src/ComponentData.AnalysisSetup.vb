Partial Public Module ComponentData

    ''' <summary>
    ''' The transient run's cavitation, filling/draining and artificial-transient settings, which
    ''' the Analysis Setup window edits and the solver reads.
    ''' </summary>
    Partial Public Structure TransientControlStyle

        ''' <summary>How the filling/draining artificial-transient resolution judges the pressure change; stored as 0 to 3.</summary>
        Public Enum FillingATRToleranceType
            AbsoluteOnly = 0
            RelativeOnly = 1
            BothAbsoluteAndRelative = 2
            EitherAbsoluteOrRelative = 3
        End Enum

        Public CavitationModel As cavitationModelEnum
        ''' <summary>The gas cavitation model's weighting factor, in (0, 1].</summary>
        Public PSI As Single
        ''' <summary>The initial void fraction of the gas cavitation model, in (0, 1].</summary>
        Public VoidFraction As Single
        Public VoidFractionReferencePressure As Single
        Public VoidFractionReferencePressureUnits As String
        ''' <summary>VoidFractionReferencePressure in psia.</summary>
        Public VoidReferencePressurePSIA As Single

        ''' <summary>The filling/draining gas; 0 or less (-1) when not given.</summary>
        Public FillingGasMolecularWeight As Single
        Public FillingGasIsentropicExpansionFactor As Single
        Public FillingGasPolytropicConstant As Single

        ''' <summary>The filling/draining artificial-transient resolution.</summary>
        Public FillingATRPressureTolType As FillingATRToleranceType
        Public FillingATRPressureAbsTol As Single
        Public FillingATRPressureAbsTolUnits As String
        ''' <summary>The relative tolerance, in percent.</summary>
        Public FillingATRPressureRelTol As Single
        Public FillingATRMaxNumberBlocks As Integer
        Public FillingATRTimeStepsPerBlock As Integer
        Public FillingATRSuccessiveBlocksRequired As Integer
        Public FillingATRHaltIfNoSteadyFound As Boolean

        ''' <summary>Whether the run stops when the steady state it starts from holds an artificial transient.</summary>
        Public StopOnArtificialTransient As Boolean
        ''' <summary>The artificial-transient criterion, in percent; -1 when not given.</summary>
        Public ArtificialTransientCriteria As Single
        ''' <summary>Flows below this are not checked for artificial transients; units "None" when not given.</summary>
        Public ArtificialTransientMinFlowCriteria As Single
        Public ArtificialTransientMinFlowCriteriaUnits As String

        ''' <summary>The text the program shows for a filling/draining pressure tolerance type.</summary>
        Public Function GetFillingATRToleranceTypeString(ToleranceType As FillingATRToleranceType) As String
            Select Case ToleranceType
                Case FillingATRToleranceType.AbsoluteOnly : Return "Absolute Only"
                Case FillingATRToleranceType.RelativeOnly : Return "Relative Only"
                Case FillingATRToleranceType.BothAbsoluteAndRelative : Return "Both Absolute and Relative"
                Case FillingATRToleranceType.EitherAbsoluteOrRelative : Return "Either Absolute or Relative"
                Case Else : Return ""
            End Select
        End Function

    End Structure

End Module
