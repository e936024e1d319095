Namespace AnalysisSetup

    ''' <summary>
    ''' The artificial-transient section of the analysis setup: whether the run stops on an
    ''' artificial transient, the criterion and the minimum flow checked. It edits its own copy and
    ''' writes TransientControl, which the solver reads, only in TransferDataToExternalObjects.
    ''' </summary>
    Friend Class MiscData
        Inherits DataSection

        Friend StopOnArtificialTransient As Boolean
        ''' <summary>The criterion, in percent; -1 when not given.</summary>
        Friend ArtificialTransientCriteria As Single
        Friend ArtificialTransientMinFlowCriteria As Single
        ''' <summary>The minimum flow's units; "None" when the minimum flow is not given.</summary>
        Friend ArtificialTransientMinFlowCriteriaUnits As String

        ''' <summary>Starts from the model's settings.</summary>
        Sub New()
            MyBase.New()
            With ComponentData.TransientControl
                StopOnArtificialTransient = .StopOnArtificialTransient
                ArtificialTransientCriteria = .ArtificialTransientCriteria
                ArtificialTransientMinFlowCriteria = .ArtificialTransientMinFlowCriteria
                ArtificialTransientMinFlowCriteriaUnits = If(.ArtificialTransientMinFlowCriteriaUnits, "None")
            End With
        End Sub

        ''' <summary>Copies all four settings; an argument that is not a MiscData changes nothing.</summary>
        Friend Overrides Sub CopyMeFrom(ByVal DataIn As DataSection, Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP)
            Dim Other = TryCast(DataIn, MiscData)
            If Other Is Nothing Then Exit Sub
            StopOnArtificialTransient = Other.StopOnArtificialTransient
            ArtificialTransientCriteria = Other.ArtificialTransientCriteria
            ArtificialTransientMinFlowCriteria = Other.ArtificialTransientMinFlowCriteria
            ArtificialTransientMinFlowCriteriaUnits = Other.ArtificialTransientMinFlowCriteriaUnits
        End Sub

        ''' <summary>
        ''' Equal settings; the minimum flow and its units count only when the minimum flow is
        ''' given on both sides.
        ''' </summary>
        Friend Overrides Function IsEquivalentTo(ByVal DataIn As DataSection, Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP) As Boolean
            Return TryCast(DataIn, MiscData) IsNot Nothing AndAlso GetMyDifferencesListRelativeTo(DataIn, SubSection).Length = 0
        End Function

        ''' <summary>One line per setting that differs from DataIn's (DataIn's value first).</summary>
        Friend Overrides Function GetMyDifferencesListRelativeTo(ByVal DataIn As DataSection, Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP) As System.Text.StringBuilder
            Dim Differences As New System.Text.StringBuilder
            Dim AsIs = TryCast(DataIn, MiscData)
            If AsIs Is Nothing Then Return Differences
            If AsIs.StopOnArtificialTransient <> StopOnArtificialTransient Then Differences.AppendLine(GetDifferenceStringForInput("Stop Run if Artificial Transient Detected", AsIs.StopOnArtificialTransient, StopOnArtificialTransient))
            If AsIs.ArtificialTransientCriteria <> ArtificialTransientCriteria Then Differences.AppendLine(GetDifferenceStringForInput("Artificial Transient Criteria", CriteriaText(AsIs), CriteriaText(Me)))
            If MinFlowText(AsIs) <> MinFlowText(Me) Then Differences.AppendLine(GetDifferenceStringForInput("Ignore Flows Less Than", MinFlowText(AsIs), MinFlowText(Me)))
            Return Differences
        End Function

        Private Shared Function CriteriaText(Data As MiscData) As String
            Return If(Data.ArtificialTransientCriteria < 0, "Undefined", Data.ArtificialTransientCriteria & " %")
        End Function

        Private Shared Function MinFlowText(Data As MiscData) As String
            Return If(UnitsExist(Data.ArtificialTransientMinFlowCriteriaUnits), Data.ArtificialTransientMinFlowCriteria & " " & Data.ArtificialTransientMinFlowCriteriaUnits, "None")
        End Function

        ''' <summary>Writes the settings into TransientControl, where the solver reads them.</summary>
        Friend Overrides Sub TransferDataToExternalObjects(Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP)
            With ComponentData.TransientControl
                .StopOnArtificialTransient = StopOnArtificialTransient
                .ArtificialTransientCriteria = ArtificialTransientCriteria
                .ArtificialTransientMinFlowCriteria = ArtificialTransientMinFlowCriteria
                .ArtificialTransientMinFlowCriteriaUnits = ArtificialTransientMinFlowCriteriaUnits
            End With
        End Sub

        ''' <summary>Undefined while the criterion is not given (negative); the minimum flow is optional.</summary>
        Friend Overrides Function Status(Optional ByVal SubSection As Section = Section.ALL_SECTIONS_IN_GROUP) As Status
            If ArtificialTransientCriteria < 0 Then Return AnalysisSetup.Status.Undefined
            Return AnalysisSetup.Status.Defined
        End Function

    End Class

End Namespace
