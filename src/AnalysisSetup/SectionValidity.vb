Namespace AnalysisSetup

    Friend Module SectionValidity

        ''' <summary>Whether a section applies to this program: the pulse setup only with the PFA module in use, every other section always.</summary>
        Friend Function IsAnalysisSetupSectionValidForApp(SubSection As Section) As Boolean
            If SubSection = Section.PFA_PulseSetup Then Return FORMMDI.pfaAccess = pfaAccessEnum.pfaAccessUse
            Return True
        End Function

    End Module

End Namespace
