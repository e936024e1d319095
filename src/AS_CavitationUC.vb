' Lets the user pick no cavitation, a vapor or gas cavitation model, or filling/draining, and
' reads and writes those settings. The constructor builds its own TransientData copy, lays out the
' frames with ArrangeForm, then fills the controls from TransientControl in LoadData. Option and
' combo handlers show the matching frames, apply model defaults and call ValidateInput, which only
' marks bad entries with icons. The owning form calls TransferData to parse the controls back into
' TransientControl. The Loadflag field is set during loading so that handlers fired by LoadData do
' not ask the parent form for a new file size estimate.
Partial Public Class AS_CavitationUC
    ''' <summary>
    ''' Filled by CopyMeFrom in the constructor; TransferData ends by calling its SyncInternalData.
    ''' </summary>
    Friend CavitationData As AnalysisSetup.TransientData
    ''' <summary>
    ''' True only while LoadData runs, so that UpdateFileSizeEstimation returns early for the change
    ''' events that LoadData's own assignments raise.
    ''' </summary>
    Private Loadflag As Boolean = False

#Region "Initialization"

    Friend Sub New(ByVal CavitationDataIn As AnalysisSetup.TransientData)
        ' Note: Called directly from A sub within the form
        ' not via an event in this class.
        InitializeComponent()
        ' Works on its own TransientData instance filled by CopyMeFrom with all sections of the
        ' group, instead of holding the caller's object.
        CavitationData = New AnalysisSetup.TransientData
        CavitationData.CopyMeFrom(CavitationDataIn, AnalysisSetup.Section.ALL_SECTIONS_IN_GROUP)
        ' Layout runs before LoadData, so the frames are in place before handlers fired by loading
        ' change their visibility and height.
        ArrangeForm()
        LoadData()
    End Sub

    Private Sub ArrangeForm()

        ' Place the Filling/Draining under normal cavitation
        FRM_FillingDraining.Location = FRM_Cavitation.Location
        ' Puts the warning 7 pixels right of the filling/draining frame and 10 pixels below its
        ' top edge.
        LBL_FillingDrainingSectioningWarning.Location = New Point(FRM_FillingDraining.Right + 7, FRM_FillingDraining.Location.Y + 10)
        ' The ATR panel sits 10 pixels under the filling/draining frame and starts collapsed.
        PNL_ATR.Location = New Point(FRM_FillingDraining.Left, FRM_FillingDraining.Bottom + 10)
        PNL_ATR.IsExpanded = False

    End Sub

    Private Sub LoadData()

        ' Cleared again at the end of this method. An exception raised in between would leave it
        ' set and block later file size updates.
        Loadflag = True

        ' Starting collapsed means PositionPanel gives the cavitation frame a height of 82, not
        ' 255, when DGCM is shown.
        Xpand_AdvancedCavitationOpts.IsExpanded = False

        Units_Mod.Load_Pressure_Units(CMB_VoidFractionPressureUnits)

        ' The compression combo must be filled before the filling/draining case below looks up its
        ' indexes with AFTListGetIndex.
        Fill_FillingDrainingProcessesCombo()

        With CMB_CavitationModel

            .BindStart()

            ' Model values 1 and 2 are the list values. TransferData and the handlers read them
            ' back with AFTListSelectedValue and compare them with the cavitation model enum.
            For i As Integer = 1 To 2
                .AFTListAdd(Output_Mod.GetCavitationModelText(i), i)
            Next

            .BindEnd()

            ' Sets a default selection. It is replaced below only when a DVCM or DGCM model is
            ' loaded.
            .SelectedItem = .AFTList(0)

        End With

        With CMB_Pressure_ToleranceType

            .BindStart()

            For i As Integer = 0 To 3
                .AFTListAdd(TransientControl.GetFillingATRToleranceTypeString(CType(i, TransientControlStyle.FillingATRToleranceType)), i)
            Next

            .BindEnd()

            .SelectedItem = .AFTList(0)

        End With

        ' Setting a radio button's Checked runs its CheckedChanged handler, which shows frames and
        ' writes defaults. So each case checks the option first and only then writes the saved
        ' values over those defaults.
        With TransientControl

            Select Case .CavitationModel

                Case GlobalDeclarations.cavitationModelEnum.cavitationModelNone

                    ' nothing to load

                    OPT_NoCavitation.Checked = True

                Case GlobalDeclarations.cavitationModelEnum.cavitationModelFillingDraining
                    OPT_EnableFillingDraining.Checked = True
                    ' Exact match on 28.97 and 1.4, the values the Air option writes, marks the
                    ' gas as air. Any other pair, such as 28.9 with 1.4, loads as Other with both
                    ' numbers shown.
                    If .FillingGasMolecularWeight = CommonNumbers.CSingle(28.97) And .FillingGasIsentropicExpansionFactor = CommonNumbers.CSingle(1.4) Then
                        OPT_FillingDraining_Air.Checked = True

                    Else
                        OPT_FillingDraining_Other.Checked = True

                        ' Non-positive values load as an empty box. TransferData stores -1 for
                        ' entries that fail to parse.
                        If .FillingGasMolecularWeight > 0 Then
                            TXT_FillingDraining_MolecularWeight.Text = .FillingGasMolecularWeight

                        Else
                            TXT_FillingDraining_MolecularWeight.Text = ""

                        End If

                        If .FillingGasIsentropicExpansionFactor > 0 Then
                            TXT_FillingDraining_IsentropicExpansionFactor.Text = .FillingGasIsentropicExpansionFactor

                        Else
                            TXT_FillingDraining_IsentropicExpansionFactor.Text = ""

                        End If

                    End If
                    ' The saved constant picks the process. Equal to the expansion factor gives
                    ' Isentropic (checked first, so a factor and constant both 1 is Isentropic).
                    ' Exactly 1 gives Isothermal. Otherwise, for example 1.2 against 1.4, it is
                    ' Polytropic. A non-positive constant leaves the combo selection unchanged.
                    If .FillingGasPolytropicConstant > 0 Then
                        TXT_FillingDraining_PolytropicConstant.Text = .FillingGasPolytropicConstant
                        If .FillingGasPolytropicConstant = .FillingGasIsentropicExpansionFactor Then
                            CMB_FillingDraining_CompressionProcess.SelectedIndex = CMB_FillingDraining_CompressionProcess.AFTListGetIndex(fillingDrainingThermodynamicProcessesEnum.Isentropic)
                        ElseIf .FillingGasPolytropicConstant = CommonNumbers.CSingle(1) Then
                            CMB_FillingDraining_CompressionProcess.SelectedIndex = CMB_FillingDraining_CompressionProcess.AFTListGetIndex(fillingDrainingThermodynamicProcessesEnum.Isothermal)
                        Else
                            CMB_FillingDraining_CompressionProcess.SelectedIndex = CMB_FillingDraining_CompressionProcess.AFTListGetIndex(fillingDrainingThermodynamicProcessesEnum.Polytropic)
                        End If
                    Else
                        TXT_FillingDraining_PolytropicConstant.Text = ""
                    End If

                Case GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM, GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM

                    ' Checking this option selects DVCM by default. The next line then overrides
                    ' that with the saved model, and the combo handler writes its defaults before
                    ' the saved values below replace them.
                    OPT_EnableCavitation.Checked = True

                    CMB_CavitationModel.SelectedIndex = CMB_CavitationModel.AFTListGetIndex(.CavitationModel)

                    If .CavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then

                        ' Only values in (0, 1] are shown. Anything else leaves the box empty, so
                        ' ValidateInput flags it.
                        If .PSI > 0 And .PSI <= 1 Then

                            TXT_Psi.Text = .PSI

                        Else

                            TXT_Psi.Text = ""

                        End If

                        If .VoidFraction > 0 And .VoidFraction <= 1 Then

                            TXT_VoidFraction.Text = .VoidFraction

                        Else

                            TXT_VoidFraction.Text = ""

                        End If

                        ' The psia copy decides whether the value in the user's units is
                        ' displayed.
                        If (.VoidReferencePressurePSIA) > 0 Then

                            TXT_VoidFractionPressure.Text = .VoidFractionReferencePressure

                        Else

                            TXT_VoidFractionPressure.Text = ""

                        End If

                        Change_ComboBox_ListIndex(CMB_VoidFractionPressureUnits, .VoidFractionReferencePressureUnits)

                    ElseIf .CavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM Then

                        ' DVCM always shows 0.5 here, whatever PSI holds.
                        TXT_Psi.Text = 0.5

                    End If
                    EnableTextBox(TXT_Psi, .CavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM, True)

            End Select

            ' The ATR tolerance and block settings are loaded for every model, not only for
            ' filling/draining.
            CMB_Pressure_ToleranceType.SelectedIndex = CMB_Pressure_ToleranceType.AFTListGetIndex(.FillingATRPressureTolType)

            TXT_TolerancePressure_Absolute.Text = .FillingATRPressureAbsTol

            Load_Pressure_Units(CMB_TolerancePressure_Absolute_Units)

            Change_ComboBox_ListIndex(CMB_TolerancePressure_Absolute_Units, .FillingATRPressureAbsTolUnits)

            TXT_TolerancePressure_Relative.Text = .FillingATRPressureRelTol

            TXT_MaxNumberOfBlocks.Text = .FillingATRMaxNumberBlocks

            TXT_StepsPerBlock.Text = .FillingATRTimeStepsPerBlock

            TXT_SuccessiveBlocksRequired.Text = .FillingATRSuccessiveBlocksRequired

            CHK_ATRHalt.Checked = .FillingATRHaltIfNoSteadyFound

        End With

        Loadflag = False

    End Sub

    Private Sub Fill_FillingDrainingProcessesCombo()

        With CMB_FillingDraining_CompressionProcess

            .BindStart()

            ' Each item's value is its enum member, so lookups go through AFTListGetIndex rather
            ' than list position.
            .AFTListAdd("Isentropic", fillingDrainingThermodynamicProcessesEnum.Isentropic)
            .AFTListAdd("Isothermal", fillingDrainingThermodynamicProcessesEnum.Isothermal)
            .AFTListAdd("Polytropic", fillingDrainingThermodynamicProcessesEnum.Polytropic)

            .BindEnd()

        End With

    End Sub

    ''' <summary>
    ''' Values 1 to 3 are stored as the combo item values and used only inside this control.
    ''' </summary>
    Private Enum fillingDrainingThermodynamicProcessesEnum
        Isentropic = 1
        Isothermal = 2
        Polytropic = 3
    End Enum

#End Region

#Region "Transfer Data"

    ''' <summary>
    ''' Parses the controls into TransientControl for the option that is checked. If no option is
    ''' checked, only SyncInternalData runs.
    ''' </summary>
    Friend Sub TransferData()

        ' Transfer settings to runtime datasection

        With TransientControl

            If Me.OPT_NoCavitation.Checked Then

                ' No cavitation
                .CavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelNone

            ElseIf Me.OPT_EnableCavitation.Checked Then

                ' Takes the list value, 1 or 2, added in LoadData.
                .CavitationModel = CMB_CavitationModel.AFTListSelectedValue

                If .CavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then

                    ' On a failed parse TryParse writes 0, so the inner check always replaces it
                    ' with 0.95. For example, "abc" becomes 0.95, while "1.5" parses and is kept
                    ' as typed.
                    If Not Single.TryParse(TXT_Psi.Text, .PSI) Then
                        If .PSI <= 0 Or .PSI > 1 Then .PSI = 0.95
                    End If

                    ' The trailing underscore joins the inner single-line If to the outer one, so
                    ' the 1e-7 default applies only when parsing fails.
                    If Not Single.TryParse(TXT_VoidFraction.Text, .VoidFraction) Then _
                    If .VoidFraction <= 0 Or .VoidFraction > 1 Then .VoidFraction = 0.0000001

                    ' On a failed parse the value is 0, which is compared with absolute zero
                    ' converted into the selected units before falling back to 1.
                    If Not Single.TryParse(TXT_VoidFractionPressure.Text, .VoidFractionReferencePressure) Then _
                     If .VoidFractionReferencePressure < Units_Mod.ConvertPressure(0, "psia", CMB_VoidFractionPressureUnits.Text) Then .VoidFractionReferencePressure = 1

                    ' Empty unit text falls back to "atm", the same unit the DGCM defaults select.
                    If Not String.IsNullOrEmpty(CMB_VoidFractionPressureUnits.Text) Then

                        .VoidFractionReferencePressureUnits = CMB_VoidFractionPressureUnits.Text

                    Else

                        .VoidFractionReferencePressureUnits = "atm"

                    End If

                    ' Keeps a psia copy next to the value in user units. LoadData tests this copy
                    ' to decide whether to show the pressure.
                    .VoidReferencePressurePSIA = Units_Mod.ConvertPressure(.VoidFractionReferencePressure, .VoidFractionReferencePressureUnits, "psia", -1)

                ElseIf .CavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM Then

                    ' As with DGCM, a failed parse leaves 0, so PSI becomes 0.5, the DVCM default.
                    If Not Single.TryParse(TXT_Psi.Text, .PSI) Then
                        If .PSI <= 0 Or .PSI > 1 Then .PSI = 0.5
                    End If

                End If

            ElseIf Me.OPT_EnableFillingDraining.Checked Then

                .CavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelFillingDraining

                ' Unparseable gas properties are stored as -1. LoadData shows those as empty
                ' boxes.
                If Not Single.TryParse(TXT_FillingDraining_MolecularWeight.Text, .FillingGasMolecularWeight) Then _
                If .FillingGasMolecularWeight <= 0 Then .FillingGasMolecularWeight = -1

                If Not Single.TryParse(TXT_FillingDraining_IsentropicExpansionFactor.Text, .FillingGasIsentropicExpansionFactor) Then _
                If .FillingGasIsentropicExpansionFactor <= 0 Then .FillingGasIsentropicExpansionFactor = -1

                If Not Single.TryParse(TXT_FillingDraining_PolytropicConstant.Text, .FillingGasPolytropicConstant) Then _
                If .FillingGasPolytropicConstant <= 0 Then .FillingGasPolytropicConstant = -1

                ' The tolerance and block settings are written only in this branch, even though
                ' LoadData always displays them.
                .FillingATRPressureTolType = Me.CMB_Pressure_ToleranceType.AFTListSelectedValue()

                .FillingATRPressureAbsTolUnits = CMB_TolerancePressure_Absolute_Units.AFTListSelectedNameText()

                .FillingATRHaltIfNoSteadyFound = CHK_ATRHalt.Checked

                Single.TryParse(TXT_TolerancePressure_Absolute.Text, .FillingATRPressureAbsTol)

                Single.TryParse(TXT_TolerancePressure_Relative.Text, .FillingATRPressureRelTol)

                ' Integer.TryParse writes 0 on failure, so unparseable block counts are stored as
                ' 0.
                Integer.TryParse(TXT_MaxNumberOfBlocks.Text, .FillingATRMaxNumberBlocks)

                Integer.TryParse(TXT_StepsPerBlock.Text, .FillingATRTimeStepsPerBlock)

                Integer.TryParse(TXT_SuccessiveBlocksRequired.Text, .FillingATRSuccessiveBlocksRequired)

            End If

        End With

        ' Runs on the copy made in the constructor, after every branch.
        CavitationData.SyncInternalData()

    End Sub

#End Region

#Region "Cavitation Model"

    ''' <summary>
    ''' Enables the void fraction fields only for DGCM, sizes the frame, writes the model defaults
    ''' and updates the estimate. LoadData later overwrites these defaults with saved values.
    ''' </summary>
    Private Sub CMB_CavitationModel_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CMB_CavitationModel.SelectedIndexChanged

        Dim blnDefaultsSet As Boolean

        ' The fields to enable or disable are decided before the default text is written below.
        EnableTextBox(TXT_VoidFraction, CMB_CavitationModel.AFTListSelectedValue = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM, False, True)
        EnableTextBox(TXT_VoidFractionPressure, CMB_CavitationModel.AFTListSelectedValue = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM, False, True)

        ' so that the following line doesn't throw a change event.
        EnableTextBox(TXT_Psi, CMB_CavitationModel.AFTListSelectedValue = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM)

        ' Labels and the unit combo follow the same DGCM test as the text boxes.
        LBL_VoidFraction.Enabled = CMB_CavitationModel.AFTListSelectedValue = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM
        LBL_VoidFractionPressure.Enabled = CMB_CavitationModel.AFTListSelectedValue = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM
        CMB_VoidFractionPressureUnits.Enabled = CMB_CavitationModel.AFTListSelectedValue = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM

        ' show 'advanced' options for DGCM, only show PSI for DVCM

        Xpand_AdvancedCavitationOpts.Visible = CMB_CavitationModel.AFTListSelectedValue = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM

        ' Hidden advanced options leave a 50-pixel frame. Otherwise PositionPanel sizes it by its
        ' expanded state.
        If Xpand_AdvancedCavitationOpts.Visible = False Then

            FRM_Cavitation.Height = 50

        Else

            PositionPanel()

        End If

        ' Change model defaults

        Select Case CMB_CavitationModel.SelectedValue

            ' DVCM only uses Psi, defaulting to 0.5. DGCM also gets void fraction 1e-7 and a
            ' reference pressure of 1 atm.
            Case GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM

                TXT_Psi.Text = 0.5

            Case GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM

                TXT_Psi.Text = 0.95
                TXT_VoidFraction.Text = 0.0000001
                ' The pressure text is set to 1 only when "atm" could be selected in the units
                ' list, so the number never appears with a different unit.
                blnDefaultsSet = Change_ComboBox_ListIndex(CMB_VoidFractionPressureUnits, "atm")
                If blnDefaultsSet Then TXT_VoidFractionPressure.Text = 1

        End Select

        UpdateFileSizeEstimation()

    End Sub

    ''' <summary>
    ''' Skips the request while LoadData runs, or when the control has no parent form. The parent
    ''' must be an AnalysisSetup_Form for the cast to succeed.
    ''' </summary>
    Private Sub UpdateFileSizeEstimation()

        ' Do not fire this when loading data from the previous time.
        If Loadflag OrElse Me.ParentForm Is Nothing Then Exit Sub

        CType(Me.ParentForm, AnalysisSetup_Form).UpdateFileSizeEstimation()

    End Sub

    ''' <summary>
    ''' Expanded advanced options need 255 pixels and collapsed ones 82. The DGCM selection handler
    ''' also calls this.
    ''' </summary>
    Private Sub PositionPanel() Handles Xpand_AdvancedCavitationOpts.PanelContracted, Xpand_AdvancedCavitationOpts.PanelExpanded

        If Xpand_AdvancedCavitationOpts.IsExpanded Then

            FRM_Cavitation.Height = 255

        Else

            FRM_Cavitation.Height = 82

        End If

    End Sub

#End Region

#Region "Option True Set Checks"

    ''' <summary>
    ''' Hides every frame whether the box became checked or unchecked. The option that becomes
    ''' checked shows its own frames in its handler.
    ''' </summary>
    Private Sub OPT_NoCavitation_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OPT_NoCavitation.CheckedChanged

        FRM_Cavitation.Visible = False
        FRM_FillingDraining.Visible = False
        PNL_ATR.Visible = False
        LBL_FillingDrainingSectioningWarning.Visible = False
        UpdateFileSizeEstimation()

    End Sub

    Private Sub OPT_EnableCavitation_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OPT_EnableCavitation.CheckedChanged

        ' Runs only for the checked state. The unchecked call just refreshes the estimate.
        If OPT_EnableCavitation.Checked Then

            FRM_FillingDraining.Visible = False
            PNL_ATR.Visible = False
            FRM_Cavitation.Visible = True
            LBL_FillingDrainingSectioningWarning.Visible = False

            ' set the default cavitation selection - this has the result of
            ' enabling advanced options based on this selection
            CMB_CavitationModel.SelectedIndex = -1

            ' Resetting to -1 first makes this assignment raise SelectedIndexChanged even when
            ' DVCM was already selected, so visibility and defaults are applied again.
            CMB_CavitationModel.SelectedIndex = CMB_CavitationModel.AFTListGetIndex((GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM))
            EnableTextBox(TXT_Psi)

        End If

        UpdateFileSizeEstimation()

    End Sub
    Private Sub OPT_EnableFillingDraining_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OPT_EnableFillingDraining.CheckedChanged
        If OPT_EnableFillingDraining.Checked Then
            FRM_Cavitation.Visible = False
            FRM_FillingDraining.Visible = True
            PNL_ATR.Visible = True
            LBL_FillingDrainingSectioningWarning.Visible = True
            ' Picks Air when neither gas option is set, which fills in air's properties through
            ' that option's handler.
            If OPT_FillingDraining_Air.Checked = False And OPT_FillingDraining_Other.Checked = False Then
                OPT_FillingDraining_Air.Checked = True
            End If
            ' Brings the polytropic constant in line with the selected process.
            SetCompressionThermodynamicIndex()
        End If
        UpdateFileSizeEstimation()
    End Sub

    Private Sub OPT_FillingDraining_Air_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles OPT_FillingDraining_Air.CheckedChanged
        If OPT_FillingDraining_Air.Checked Then
            EnableTextBox(TXT_FillingDraining_MolecularWeight)
            EnableTextBox(TXT_FillingDraining_IsentropicExpansionFactor)
            ' These are the exact values that LoadData tests to recognize air on reload.
            TXT_FillingDraining_MolecularWeight.Text = CommonNumbers.CDecimalRead("28.97")
            TXT_FillingDraining_IsentropicExpansionFactor.Text = CommonNumbers.CDecimalRead("1.4")
            ' Runs after the factor text is set, so Isentropic copies 1.4 into the polytropic
            ' constant.
            SetCompressionThermodynamicIndex()
        End If
    End Sub

    Private Sub OPT_FillingDraining_Other_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles OPT_FillingDraining_Other.CheckedChanged
        If OPT_FillingDraining_Other.Checked Then
            ' Keeps the current numbers and makes the boxes editable for another gas.
            EnableTextBox(TXT_FillingDraining_MolecularWeight, True, True)
            EnableTextBox(TXT_FillingDraining_IsentropicExpansionFactor, True, True)
            SetCompressionThermodynamicIndex()
        End If
    End Sub

    ''' <summary>
    ''' This box is not in TriggerValidateInput's list, so it calls ValidateInput itself after
    ''' mirroring the factor into the polytropic constant under Isentropic.
    ''' </summary>
    Private Sub TXT_FillingDraining_IsentropicExpansionFactor_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TXT_FillingDraining_IsentropicExpansionFactor.TextChanged
        If CMB_FillingDraining_CompressionProcess.SelectedIndex = CMB_FillingDraining_CompressionProcess.AFTListGetIndex(fillingDrainingThermodynamicProcessesEnum.Isentropic) Then
            TXT_FillingDraining_PolytropicConstant.Text = TXT_FillingDraining_IsentropicExpansionFactor.Text
        End If
        ValidateInput()
    End Sub


#End Region

#Region "Validate Input"

    ''' <summary>
    ''' Shared handler that re-checks every entry whenever any watched field or the pressure units
    ''' change.
    ''' </summary>
    Private Sub TriggerValidateInput(ByVal sender As Object, ByVal e As EventArgs) Handles TXT_Psi.TextChanged, TXT_VoidFraction.TextChanged, TXT_VoidFractionPressure.TextChanged, CMB_VoidFractionPressureUnits.SelectedIndexChanged, TXT_FillingDraining_MolecularWeight.TextChanged, TXT_FillingDraining_PolytropicConstant.TextChanged
        ValidateInput()
    End Sub
    ''' <summary>
    ''' Only shows or hides warning icons. It neither blocks input nor changes values, so
    ''' TransferData applies its own fallbacks.
    ''' </summary>
    Private Sub ValidateInput()

        If Me.OPT_EnableCavitation.Checked Then

            ' Psi and void fraction must be in (0, 1], and the reference pressure above absolute
            ' zero in the selected units.
            If CMB_CavitationModel.SelectedIndex = CMB_CavitationModel.AFTListGetIndex(GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM) Then

                ' PSI
                If Not ValueOK(TXT_Psi.Text, 0, False, 1, True, CommonNumbers.ValidationDataType.Float) Then
                    ShowControlUndefinedIcon(TXT_Psi, System.Windows.Forms.ArrowDirection.Right, ToolTip1, "Psi must be greater than 0 and less than or equal to 1")
                Else
                    HideControlUndefinedIcon(TXT_Psi)
                End If

                ' Void Fraction
                If Not ValueOK(TXT_VoidFraction.Text, 0, False, 1, True, CommonNumbers.ValidationDataType.Float) Then
                    ShowControlUndefinedIcon(TXT_VoidFraction, System.Windows.Forms.ArrowDirection.Right, ToolTip1, "Void Fraction must be greater than 0 and less than or equal to 1")
                Else
                    HideControlUndefinedIcon(TXT_VoidFraction)
                End If

                ' Void Fraction Pressure
                If UnitsExist(CMB_VoidFractionPressureUnits.Text) Then

                    ' Runs only when the unit text is known. Otherwise the pressure icon keeps its
                    ' previous state.
                    If Not ValueOK(TXT_VoidFractionPressure.Text, Units_Mod.ConvertPressure(0, "psia", CMB_VoidFractionPressureUnits.Text), False, Single.MaxValue, True, CommonNumbers.ValidationDataType.Float) Then
                        ShowControlUndefinedIcon(TXT_VoidFractionPressure, System.Windows.Forms.ArrowDirection.Right, ToolTip1, "Void Fraction Reference Pressure must be greater than absolute zero pressure")
                    Else
                        HideControlUndefinedIcon(TXT_VoidFractionPressure)
                    End If

                End If

            Else

                ' no GDCM selected - hide any warnings if present
                HideControlUndefinedIcon(TXT_Psi)
                HideControlUndefinedIcon(TXT_VoidFraction)
                HideControlUndefinedIcon(TXT_VoidFractionPressure)

            End If

        ElseIf Me.OPT_EnableFillingDraining.Checked Then
            'Gas Molecular Weight
            If Not ValueOK(TXT_FillingDraining_MolecularWeight.Text, 0, False, Single.MaxValue, False, CommonNumbers.ValidationDataType.Float) Then
                ShowControlUndefinedIcon(TXT_FillingDraining_MolecularWeight, System.Windows.Forms.ArrowDirection.Right, ToolTip1, "Gas Molecular Weight must be greater than 0")
            Else
                HideControlUndefinedIcon(TXT_FillingDraining_MolecularWeight)
            End If

            'Gas Isentropic Expansion Factor
            If Not ValueOK(TXT_FillingDraining_IsentropicExpansionFactor.Text, 0, False, Single.MaxValue, False, CommonNumbers.ValidationDataType.Float) Then
                ShowControlUndefinedIcon(TXT_FillingDraining_IsentropicExpansionFactor, System.Windows.Forms.ArrowDirection.Right, ToolTip1, "Gas Isentropic Expansion Factor must be greater than 0")
            Else
                HideControlUndefinedIcon(TXT_FillingDraining_IsentropicExpansionFactor)
            End If


            ' Under Isentropic the polytropic box mirrors the expansion factor, so its warning
            ' repeats the factor's message.
            If CMB_FillingDraining_CompressionProcess.SelectedIndex = CMB_FillingDraining_CompressionProcess.AFTListGetIndex(fillingDrainingThermodynamicProcessesEnum.Isentropic) Then 'Isentropic
                If Not ValueOK(TXT_FillingDraining_PolytropicConstant.Text, 0, False, Single.MaxValue, False, CommonNumbers.ValidationDataType.Float) Then
                    ShowControlUndefinedIcon(TXT_FillingDraining_PolytropicConstant, System.Windows.Forms.ArrowDirection.Right, ToolTip1, "Gas Isentropic Expansion Factor must be greater than 0")
                Else
                    HideControlUndefinedIcon(TXT_FillingDraining_PolytropicConstant)
                End If
            Else

                'Gas Polytropic Constant

                If Not ValueOK(TXT_FillingDraining_PolytropicConstant.Text, 0, False, Single.MaxValue, False, CommonNumbers.ValidationDataType.Float) Then
                    ShowControlUndefinedIcon(TXT_FillingDraining_PolytropicConstant, System.Windows.Forms.ArrowDirection.Right, ToolTip1, "Gas Expansion Polytropic Constant must be greater than or equal to 0")
                Else
                    HideControlUndefinedIcon(TXT_FillingDraining_PolytropicConstant)
                End If


            End If

        Else

            ' no GDCM selected - hide any warnings if present
            HideControlUndefinedIcon(TXT_Psi)
            HideControlUndefinedIcon(TXT_VoidFraction)
            HideControlUndefinedIcon(TXT_VoidFractionPressure)
            HideControlUndefinedIcon(TXT_FillingDraining_MolecularWeight)
            HideControlUndefinedIcon(TXT_FillingDraining_IsentropicExpansionFactor)
            HideControlUndefinedIcon(TXT_FillingDraining_PolytropicConstant)

        End If

    End Sub

#End Region

#Region "Gas Thermodynamic Index Selection"

    ''' <summary>
    ''' Isentropic copies the expansion factor text and Isothermal sets "1". Both match the tests
    ''' LoadData uses to pick the process back. Polytropic keeps the current text and passes True to
    ''' EnableTextBox.
    ''' </summary>
    Private Sub SetCompressionThermodynamicIndex()
        Select Case CMB_FillingDraining_CompressionProcess.SelectedIndex
            Case CMB_FillingDraining_CompressionProcess.AFTListGetIndex(fillingDrainingThermodynamicProcessesEnum.Isentropic)
                EnableTextBox(TXT_FillingDraining_PolytropicConstant)
                TXT_FillingDraining_PolytropicConstant.Text = TXT_FillingDraining_IsentropicExpansionFactor.Text
            Case CMB_FillingDraining_CompressionProcess.AFTListGetIndex(fillingDrainingThermodynamicProcessesEnum.Isothermal)
                EnableTextBox(TXT_FillingDraining_PolytropicConstant)
                TXT_FillingDraining_PolytropicConstant.Text = "1"
            Case CMB_FillingDraining_CompressionProcess.AFTListGetIndex(fillingDrainingThermodynamicProcessesEnum.Polytropic)
                EnableTextBox(TXT_FillingDraining_PolytropicConstant, True)
        End Select

    End Sub

    ''' <summary>
    ''' Runs again when LoadData selects the saved process, so Isentropic copies the factor text
    ''' just loaded.
    ''' </summary>
    Private Sub CMB_FillingDraining_CompressionProcess_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMB_FillingDraining_CompressionProcess.SelectedIndexChanged
        SetCompressionThermodynamicIndex()
    End Sub

#End Region

#Region "Cavitation Panels"
    ''' <summary>
    ''' Handles the same expand and contract events as the parameterless PositionPanel. Its body is
    ''' empty, so the resizing comes from that overload.
    ''' </summary>
    Private Sub PositionPanel(p As AFTPanelXpand) Handles Xpand_AdvancedCavitationOpts.PanelExpanded, Xpand_AdvancedCavitationOpts.PanelContracted

    End Sub
#End Region

End Class
