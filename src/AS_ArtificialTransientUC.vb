''' <summary>
''' A user control for editing the artificial-transient settings. The constructor fills a new
''' MiscData from the caller's data, and LoadData puts its values into the controls. ValidateInputs
''' runs on every text change and shows or hides an undefined icon beside each box. TransferData
''' writes the controls back into ArtificialTransientData, and the caller reads the result from
''' there. The defaults button sets the data and the controls together. Loadflag is True only while
''' LoadData runs.
''' </summary>
Public Class AS_ArtificialTransientUC

    Friend ArtificialTransientData As AnalysisSetup.MiscData
    Private Loadflag As Boolean = False

    Friend Sub New(ArtificialTransientDataIn As AnalysisSetup.MiscData)
        ' This call is required by the designer.
        InitializeComponent()
        ArtificialTransientData = New AnalysisSetup.MiscData()
        ' Edits go to this new object, not to ArtificialTransientDataIn, until the caller reads
        ' ArtificialTransientData.
        ArtificialTransientData.CopyMeFrom(ArtificialTransientDataIn, AnalysisSetup.Section.ALL_SECTIONS_IN_GROUP)
        LoadData()

    End Sub
    Private Sub LoadData()

        With ArtificialTransientData

            ' The caption drops "RENVEVIA" from the app name and appends " &Defaults", where the
            ' ampersand marks the access key.
            BTN_Defaults.Text = RENVEVIAAppName.Replace("RENVEVIA", "").Trim() & " &Defaults"

            Loadflag = True

            ' The unit list must be filled before Change_ComboBox_ListIndex can select the stored
            ' units.
            Load_VolumetricFlowRate_Units(CMB_TransientFlowCriteriaUnits)

            SetCheckBox(CHK_StopOnArtificalTransient, .StopOnArtificialTransient)

            'artificial transient state
            If .ArtificialTransientCriteria >= 0 Then TXT_TransientCriteria.Text = CStr(.ArtificialTransientCriteria)
            ' If no stored units exist, the flow box stays blank, which pairs with TransferData
            ' writing "None" for an undefined box.
            If UnitsExist(.ArtificialTransientMinFlowCriteriaUnits) Then
                'transientMinFlow
                TXT_TransientFlowCriteria.Text = CStr(.ArtificialTransientMinFlowCriteria)

                'transient min flow units
                Change_ComboBox_ListIndex(CMB_TransientFlowCriteriaUnits, .ArtificialTransientMinFlowCriteriaUnits)
            End If
        End With

        ' Validating once here makes the icons match the loaded values, since setting Text alone
        ' may not be enough.
        ValidateInputs()

        Loadflag = False
    End Sub

    Friend Sub TransferData()

        ' transfer screen data to database object
        With ArtificialTransientData
            .StopOnArtificialTransient = CHK_StopOnArtificalTransient.CheckState

            If ControlDefined(TXT_TransientCriteria) Then
                .ArtificialTransientCriteria = CSingle(TXT_TransientCriteria.Text)
            Else
                ' A value of -1 marks the criterion as unset, and LoadData skips negative values.
                .ArtificialTransientCriteria = -1
            End If

            If ControlDefined(TXT_TransientFlowCriteria) Then
                .ArtificialTransientMinFlowCriteria = CSingle(TXT_TransientFlowCriteria.Text)
                .ArtificialTransientMinFlowCriteriaUnits = CMB_TransientFlowCriteriaUnits.Text
            Else
                .ArtificialTransientMinFlowCriteriaUnits = "None"
            End If

        End With
    End Sub

    Private Sub ValidateInputs(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing) Handles TXT_TransientCriteria.TextChanged, TXT_TransientFlowCriteria.TextChanged
        ' The criterion must be a float of at least 0, while the minimum flow accepts any Single.
        If Not ValueOK(TXT_TransientCriteria.Text, 0, True, Single.MaxValue, True, ValidationDataType.Float) Then
            ShowControlUndefinedIcon(TXT_TransientCriteria)
        Else
            HideControlUndefinedIcon(TXT_TransientCriteria)
        End If

        If Not ValueOK(TXT_TransientFlowCriteria.Text, Single.MinValue, True, Single.MaxValue, True, ValidationDataType.Float) Then
            ShowControlUndefinedIcon(TXT_TransientFlowCriteria)
        Else
            HideControlUndefinedIcon(TXT_TransientFlowCriteria)
        End If
    End Sub

    Private Sub BTN_Defaults_Click(sender As Object, e As EventArgs) Handles BTN_Defaults.Click

        With ArtificialTransientData

            .StopOnArtificialTransient = True
            SetCheckBox(CHK_StopOnArtificalTransient, .StopOnArtificialTransient)
            ' The defaults are stop enabled, a criterion of 0.5, a minimum flow of 0, and the
            ' preferred flow units.
            ArtificialTransientData.ArtificialTransientCriteria = 0.5
            TXT_TransientCriteria.Text = CStr(.ArtificialTransientCriteria)
            .ArtificialTransientMinFlowCriteria = 0
            TXT_TransientFlowCriteria.Text = CStr(.ArtificialTransientMinFlowCriteria)
            .ArtificialTransientMinFlowCriteriaUnits = ComponentData.ParameterData.PreferredUnits(4)
            Change_ComboBox_ListIndex(CMB_TransientFlowCriteriaUnits, .ArtificialTransientMinFlowCriteriaUnits)
        End With
    End Sub
End Class
