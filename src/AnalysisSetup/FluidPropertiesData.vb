Namespace AnalysisSetup

    ''' <summary>
    ''' The fluid section of the analysis setup. The fluid is edited elsewhere; this section only
    ''' reports whether the model has one (the main window's checklist item 2).
    ''' </summary>
    Friend Class FluidPropertiesData
        Inherits DataSection

        Friend FluidDefined As Boolean

        Sub New()
            MyBase.New()
            FluidDefined = FORMMDI IsNot Nothing AndAlso FORMMDI.ChecklistItem(2)
        End Sub

        Friend Overrides Sub CopyMeFrom(ByVal DataIn As DataSection, Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP)
            Dim Other = TryCast(DataIn, FluidPropertiesData)
            If Other IsNot Nothing Then FluidDefined = Other.FluidDefined
        End Sub

        Friend Overrides Function IsEquivalentTo(ByVal DataIn As DataSection, Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP) As Boolean
            Dim Other = TryCast(DataIn, FluidPropertiesData)
            Return Other IsNot Nothing AndAlso Other.FluidDefined = FluidDefined
        End Function

        Friend Overrides Function GetMyDifferencesListRelativeTo(ByVal DataIn As DataSection, Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP) As System.Text.StringBuilder
            Return New System.Text.StringBuilder
        End Function

        ''' <summary>Nothing to hand on: the section edits nothing.</summary>
        Friend Overrides Sub TransferDataToExternalObjects(Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP)
        End Sub

        Friend Overrides Function Status(Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP) As Status
            Return If(FluidDefined, AnalysisSetup.Status.Defined, AnalysisSetup.Status.Undefined)
        End Function

    End Class

End Namespace
