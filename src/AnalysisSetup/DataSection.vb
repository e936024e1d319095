Namespace AnalysisSetup

    ''' <summary>The sections of the Analysis Setup window's data; PipeSectioning to OutputJunctions are one group, in this order.</summary>
    Friend Enum Section
        ALL_SECTIONS_IN_GROUP
        PFA_PulseSetup
        PipeSectioning
        OutputStations
        OutputJunctions
        SimulationDuration
    End Enum

    ''' <summary>How complete a section's data is; Defined is 0.</summary>
    Friend Enum Status
        Defined = 0
        Undefined
        OptionalDefault
        OptionalUserDefined
        Blank
    End Enum

    ''' <summary>
    ''' One group of the Analysis Setup window's data: a copy of the model's settings that a panel edits,
    ''' compares with another copy and hands back to the model.
    ''' </summary>
    Friend MustInherit Class DataSection

        Friend MustOverride Sub CopyMeFrom(ByVal DataIn As DataSection, Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP)

        Friend MustOverride Function IsEquivalentTo(ByVal DataIn As DataSection, Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP) As Boolean

        Friend MustOverride Function GetMyDifferencesListRelativeTo(ByVal DataIn As DataSection, Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP) As System.Text.StringBuilder

        Friend MustOverride Sub TransferDataToExternalObjects(Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP)

        Friend MustOverride Function Status(Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP) As Status

    End Class

End Namespace
