' Hosts a sectioning setup panel where the user picks Automatic, Fixed Count or Fixed Time Step
' sectioning and an allowed wavespeed variance, then sees the resulting time step, section count,
' variance and a per-pipe detail grid. Every input change goes through UpdateSearchOptions. It
' validates the boxes, reruns the three searches on a SectionSearch object only when their cached
' inputs changed, picks the values for the checked mode, and refreshes the detail table, layout
' and row colors. The cached result fields are shared state, with -1 and False marking a result
' that is not available. Settings reach SectioningData through TransferData, and the pipes are
' sectioned from SectioningData when the control is disposed.
Imports System.Text
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports JoinPipes

Public Class AS_Sectioning_bUC

#Region "   Declarations"
    ''' <summary>
    ''' Rebuilt by SetJoinInfo each time the join count is refreshed, and handed to the join dialog
    ''' in JoinPipesClicked.
    ''' </summary>
    Private JoinManager As JoinPipes.JoinManager
    ''' <summary>
    ''' The constructor fills this instance from the data passed in. JoinPipesClicked resizes its
    ''' output stations and TransferData syncs it.
    ''' </summary>
    Friend UCSectioningData As CodeBase.AnalysisSetup.PipeSectioningData
    ''' <summary>
    ''' Runs every search and detail calculation. It is replaced after pipes are joined, because it
    ''' is built from the current PipeObj and MaxPipeIndex.
    ''' </summary>
    Private BackgroundSearch As SectionSearch

    'Data table for detailed toggle-able info
    Private DetailTable As DataTable

    'Cache search values to avoid unnecessary searches when showing details
    Private AutoSectionCount As Integer
    ''' <summary>
    ''' Auto search results. A reset stores -1 in the numbers and False in AutoSectionAvailable, and
    ''' the details panel then shows TBD.
    ''' </summary>
    Private AutoSectionTimeStep As Single
    Private AutoSectionAvailable As Boolean
    Private AutoSectionMaxAbsFracVariance As Single

    ''' <summary>
    ''' Fixed count cache. FixedCountSectionCount and FixedCountSectionAllowedVariance together form
    ''' the key that decides whether the search runs again.
    ''' </summary>
    Private FixedCountSectionCount As Integer
    Private FixedCountSectionTimeStep As Single
    Private FixedCountSectionAvailable As Boolean
    Private FixedCountSectionMaxAbsFracVariance As Single
    ''' <summary>
    ''' The allowed variance used for the cached fixed count result, so that a change of variance
    ''' alone still triggers a new search.
    ''' </summary>
    Private FixedCountSectionAllowedVariance As Single

    ''' <summary>
    ''' Fixed time step cache. FixedTimeStepSectionTimeStep holds the step the user entered and is
    ''' compared with the next entry.
    ''' </summary>
    Private FixedTimeStepSectionCount As Integer
    Private FixedTimeStepSectionTimeStep As Single
    Private FixedTimeStepSectionAvailable As Boolean
    Private FixedTimeStepSectionMaxAbsFracVariance As Single

    ''' <summary>
    ''' Allowed variance as a fraction, for example 0.1 for 10 percent. It holds -1 when the user
    ''' value cannot be used, and the OK flag then stays False.
    ''' </summary>
    Private AllowedFractionalVarianceValue As Single
    Private AllowedFractionalVarianceValueOK As Boolean

    'Data for currently selected search options
    Private SelectedMaximumVariance As Single
    ''' <summary>
    ''' Values for the checked mode. SelectedMultiplier is the estimated run time relative to
    ''' Automatic, where Automatic itself counts as 1.
    ''' </summary>
    Private SelectedTimeStep As Single
    Private SelectedMultiplier As Single
    Private SelectionAvailable As Boolean

    'Cache detail step to avoid re-running
    Private CurrentDetailTimeStep As Single
#End Region

#Region " Initialization "

    ''' <summary>
    ''' Handlers are attached last, so the control assignments in LoadData fire no change events.
    ''' UpdateSearchOptions then runs exactly once, explicitly, after the tips and detail table
    ''' exist. SetJoinInfo must run before any join click, because it creates JoinManager.
    ''' </summary>
    Friend Sub New(sectioningDataIn As CodeBase.AnalysisSetup.PipeSectioningData)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        UCSectioningData = New AnalysisSetup.PipeSectioningData
        ' A new PipeSectioningData is created and filled through CopyMeFrom for all sections in
        ' the group. Later calls in this control act on that new instance.
        UCSectioningData.CopyMeFrom(sectioningDataIn, AnalysisSetup.Section.ALL_SECTIONS_IN_GROUP)

        'Instantiate auto-sectioning object
        BackgroundSearch = New SectionSearch(PipeObj, MaxPipeIndex, FORMMDI.AnalysisType <> analysisTypeEnum.analysisTypeTransientWH)

        Dock = DockStyle.Fill

        ' LoadData fills the inputs and radio buttons before the searches run. UpdateSearchOptions
        ' reads those inputs, so it must come after LoadData.
        LoadData()
        SetJoinInfo()
        ConfigureDetailTable()
        CreateFlyoutTips()
        UpdateSearchOptions()
        Arrange()
        ValidateControlInputs()
        AddHandlers()

    End Sub

    ''' <summary>
    ''' The three text boxes and five radio buttons all drive UpdateSearchOptions. The grid handlers
    ''' customize sorting, row coloring, display text and painting, and the grid's context menu is
    ''' suppressed.
    ''' </summary>
    Private Sub AddHandlers()

        AddHandler CHK_ShowDetails.CheckedChanged, Sub() ToggleDetailsVisibility()
        AddHandler BTN_JoinPipesJunctions.Click, Sub() JoinPipesClicked()
        AddHandler BTN_ImpulseDefault.Click, Sub() ApplyDefaultsImpulse()
        AddHandler BTN_UserDefault.Click, Sub() ApplyDefaultsUser()
        AddHandler BTN_SetAsDefault.Click, Sub() SetDefaultsUser()

        AddHandler GRD_Detail.PaintEx, AddressOf DevExpressGridToComponentOneStyle
        ' Setting Allow to False stops the grid from showing any popup menu on the detail view.
        AddHandler VIEW_Detail.PopupMenuShowing, Sub(sender As Object, e As PopupMenuShowingEventArgs) e.Allow = False
        AddHandler VIEW_Detail.RowStyle, AddressOf GRDVIEW_Detail_RowStyle
        AddHandler VIEW_Detail.CustomColumnSort, AddressOf GRDVIEW_Detail_CustomColumnSort
        AddHandler VIEW_Detail.EndSorting, AddressOf GRDVIEW_Detail_EndSorting
        AddHandler VIEW_Detail.CustomColumnDisplayText, AddressOf VIEW_Detail_CustomColumnDisplayText

        AddHandler OPT_ModeAutomatic.CheckedChanged, AddressOf OptionChangedHandler
        AddHandler OPT_ModeSpecifiedSectioning.CheckedChanged, AddressOf OptionChangedHandler
        AddHandler OPT_ModeSpecifiedTimeStep.CheckedChanged, AddressOf OptionChangedHandler
        AddHandler OPT_Variance10Percent.CheckedChanged, AddressOf OptionChangedHandler
        AddHandler OPT_VarianceUserDefined.CheckedChanged, AddressOf OptionChangedHandler

        AddHandler TXT_MaxAllowedAbsPercentVariance.TextChanged, Sub() UpdateSearchOptions()
        AddHandler TXT_FixedCountSectionCount.TextChanged, Sub() UpdateSearchOptions()
        AddHandler TXT_FixedTimeStepTimeStep.TextChanged, Sub() UpdateSearchOptions()
        ' This display handler only changes how the time step text looks. It does not change
        ' EditValue.
        AddHandler TXT_FixedTimeStepTimeStep.CustomDisplayText, AddressOf TimeStepDisplayFormat

        ' The Disposed handler sections the pipes with the saved settings when the panel goes
        ' away.
        AddHandler Me.Disposed, AddressOf AS_Sectioning_bUC_Disposed

    End Sub

    Private Sub AS_Sectioning_bUC_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        CommonControls.SetFonts(Me)

    End Sub

#End Region

#Region " Calculations and Search "

    ''' <summary>
    ''' Converts the variance radio selection into a fraction. Standard gives 0.1. A user entry of
    ''' "2.5" gives 0.025. An entry of "0", a negative number or non-numeric text gives -1 with the
    ''' OK flag False, which makes all three searches reset. If neither radio is checked, the
    ''' previous values are left as they are.
    ''' </summary>
    Private Sub UpdateAllowedFractionalVariance()

        If OPT_Variance10Percent.Checked Then
            'When using standard variance, no need to set numeric value
            AllowedFractionalVarianceValue = 0.1!
            AllowedFractionalVarianceValueOK = True
        ElseIf OPT_VarianceUserDefined.Checked Then
            'Try to get valid float from text box
            Dim varUserPercent As Single
            ' The value must parse and be strictly positive. Zero is rejected here, the same way
            ' the magnitude validator rejects it for the box.
            If Single.TryParse(TXT_MaxAllowedAbsPercentVariance.Text, varUserPercent) AndAlso varUserPercent > 0 Then
                AllowedFractionalVarianceValue = varUserPercent / 100.0!
                AllowedFractionalVarianceValueOK = True
            Else
                AllowedFractionalVarianceValue = -1
                AllowedFractionalVarianceValueOK = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs the automatic search only when the inputs differ from the last run. The last run is
    ''' recognized by the allowed variance stored in the first entry of BackgroundSearch.Results. If
    ''' the search is not ready or the variance is invalid, all auto results are reset to -1 and
    ''' marked unavailable.
    ''' </summary>
    Private Sub UpdateAutoSection()
        UpdateAllowedFractionalVariance()

        If BackgroundSearch.ReadyToSection AndAlso AllowedFractionalVarianceValueOK Then

            'Check previous result
            If Not AutoSectionAvailable OrElse BackgroundSearch.Results.Count <= 0 OrElse BackgroundSearch.Results(0).AllowedAbsFractionalVariance <> AllowedFractionalVarianceValue Then
                'Input has changed - rerun search

                Dim tmpAutoSearchResult = BackgroundSearch.AutoSearch(AllowedFractionalVarianceValue)
                ' Copies the section count, time step and worst absolute variance out of the
                ' returned result. The multiplier math and the detail display depend on these
                ' values.
                With tmpAutoSearchResult
                    AutoSectionCount = .SectionCount
                    AutoSectionTimeStep = .TimeStepSeconds
                    AutoSectionMaxAbsFracVariance = .MaxAbsFractionalVariance
                    AutoSectionAvailable = True
                End With

            End If
        Else
            'Quietly reset results
            AutoSectionCount = -1
            AutoSectionTimeStep = -1
            AutoSectionMaxAbsFracVariance = -1
            AutoSectionAvailable = False
        End If

    End Sub

    ''' <summary>
    ''' Requires a ready search, a valid variance and a section count that parses as a positive
    ''' integer. For example, "3" with 10 percent runs SingleSectionResult(3, 0.1) once, and
    ''' repeating "3" at 10 percent reuses the cache. Input of "0" or "x" resets the fields to -1,
    ''' so the next valid entry always differs and runs a new search.
    ''' </summary>
    Private Sub UpdateFixedCountSection()
        UpdateAllowedFractionalVariance()

        'Validate user input
        Dim sectionCount As Integer
        If BackgroundSearch.ReadyToSection AndAlso AllowedFractionalVarianceValueOK AndAlso Integer.TryParse(TXT_FixedCountSectionCount.Text, sectionCount) AndAlso sectionCount > 0 Then

            'Avoid re-search of same data
            If sectionCount <> FixedCountSectionCount OrElse AllowedFractionalVarianceValue <> FixedCountSectionAllowedVariance Then

                ' The result supplies the time step and maximum variance that this section count
                ' produces in the controlling pipe.
                Dim tmpSingleSearchResult = BackgroundSearch.SingleSectionResult(sectionCount, AllowedFractionalVarianceValue)
                With tmpSingleSearchResult
                    FixedCountSectionCount = .SectionCount
                    FixedCountSectionTimeStep = .TimeStepSeconds
                    FixedCountSectionMaxAbsFracVariance = .MaxAbsFractionalVariance
                    FixedCountSectionAllowedVariance = AllowedFractionalVarianceValue
                    FixedCountSectionAvailable = True
                End With

            End If
        Else
            'Quietly reset results
            FixedCountSectionCount = -1
            FixedCountSectionTimeStep = -1
            FixedCountSectionMaxAbsFracVariance = -1
            FixedCountSectionAllowedVariance = -1
            FixedCountSectionAvailable = False
        End If

    End Sub

    ''' <summary>
    ''' Parses EditValue rather than Text and requires a positive number of seconds. The search runs
    ''' only when the entered step differs from the cached one. Invalid input resets the cache to
    ''' -1.
    ''' </summary>
    Private Sub UpdateFixedTimeStepSection()
        UpdateAllowedFractionalVariance()

        Dim timeStepSeconds As Single
        If BackgroundSearch.ReadyToSection AndAlso AllowedFractionalVarianceValueOK AndAlso Single.TryParse(TXT_FixedTimeStepTimeStep.EditValue.ToString, timeStepSeconds) AndAlso timeStepSeconds > 0 Then

            'Avoid re-search of same data
            If timeStepSeconds <> FixedTimeStepSectionTimeStep Then

                Dim tmpFixedTimeStepResult = BackgroundSearch.FixedTimeStepResult(timeStepSeconds, AllowedFractionalVarianceValue)
                With tmpFixedTimeStepResult
                    FixedTimeStepSectionCount = .SectionCount
                    ' Stores the entered step rather than a step from the result, so the
                    ' comparison above matches the user's exact input.
                    FixedTimeStepSectionTimeStep = timeStepSeconds
                    FixedTimeStepSectionMaxAbsFracVariance = .MaxAbsFractionalVariance
                    FixedTimeStepSectionAvailable = True
                End With

            End If
        Else
            'Quietly reset results
            FixedTimeStepSectionCount = -1
            FixedTimeStepSectionTimeStep = -1
            FixedTimeStepSectionMaxAbsFracVariance = -1
            FixedTimeStepSectionAvailable = False
        End If

    End Sub

    ''' <summary>
    ''' Formats positive time steps with the custom numeric pattern, where the spaces are literal
    ''' grouping characters. For example, 0.0001 is shown as "0.000 100 000". Zero, negative and
    ''' unparsable values keep their default text.
    ''' </summary>
    Private Sub TimeStepDisplayFormat(sender As Object, e As DevExpress.XtraEditors.Controls.CustomDisplayTextEventArgs)

        Dim timeStepSeconds As Single
        If e.Value IsNot Nothing AndAlso Single.TryParse(e.Value.ToString, timeStepSeconds) AndAlso timeStepSeconds > 0 Then
            e.DisplayText = timeStepSeconds.ToString("0.000 000 000")
        End If

    End Sub

    ''' <summary>
    ''' A CheckedChanged event fires both for the radio that loses its check and for the one that
    ''' gains it. Acting only on the checked sender gives one update per switch.
    ''' </summary>
    Private Sub OptionChangedHandler(sender As Object, e As EventArgs)
        Dim optThis As RadioButton = DirectCast(sender, RadioButton)
        If optThis IsNot Nothing AndAlso optThis.Checked Then
            UpdateSearchOptions()
        End If

    End Sub

    ''' <summary>
    ''' Validation runs first so that invalid boxes are flagged. All three searches run before the
    ''' selection step, because the fixed modes compare their time step against the auto time step.
    ''' </summary>
    Private Sub UpdateSearchOptions()

        ValidateControlInputs()

        UpdateAutoSection()
        UpdateFixedCountSection()
        UpdateFixedTimeStepSection()

        'Get Current Selection
        If OPT_ModeAutomatic.Checked AndAlso AutoSectionAvailable Then

            SelectedMaximumVariance = AutoSectionMaxAbsFracVariance
            SelectedTimeStep = AutoSectionTimeStep
            SelectedMultiplier = 1
            SelectionAvailable = True

        ElseIf OPT_ModeSpecifiedSectioning.Checked AndAlso FixedCountSectionAvailable Then

            SelectedMaximumVariance = FixedCountSectionMaxAbsFracVariance
            SelectedTimeStep = FixedCountSectionTimeStep
            'Estimation based on theory (work * number of time steps)
            SelectedMultiplier = (AutoSectionTimeStep / FixedCountSectionTimeStep) ^ 2
            SelectionAvailable = True

        ElseIf OPT_ModeSpecifiedTimeStep.Checked AndAlso FixedTimeStepSectionAvailable Then

            SelectedMaximumVariance = FixedTimeStepSectionMaxAbsFracVariance
            SelectedTimeStep = FixedTimeStepSectionTimeStep
            'Estimation based on theory (work * number of time steps)
            SelectedMultiplier = (AutoSectionTimeStep / FixedTimeStepSectionTimeStep) ^ 2
            SelectionAvailable = True

        Else

            ' When the checked mode has no available result, every selected value becomes -1.
            ' UpdateDetails then reports the options as not fully defined.
            SelectedMaximumVariance = -1
            SelectedTimeStep = -1
            SelectedMultiplier = -1
            SelectionAvailable = False

        End If

        ' UpdateDetails reads the Selected values set just above. RefreshRowStyles then forces the
        ' grid to recolor its rows against the current variance limit.
        UpdateDetails()

        Arrange()
        RefreshRowStyles()

    End Sub

    ''' <summary>
    ''' The checkbox state is saved in GeneralPref.ShowSectioningDetails, which Arrange reads to
    ''' choose between the detailed layout and the compact one.
    ''' </summary>
    Private Sub ToggleDetailsVisibility()

        GeneralPref.ShowSectioningDetails = CHK_ShowDetails.Checked
        Arrange()

    End Sub

#End Region

#Region " Instructions and Data Table "

    ''' <summary>
    ''' Removes any flyout tip controls already on the panel, then builds three tips, one for each
    ''' help picture. Each tip has a title and formatted text, and its beak points left.
    ''' </summary>
    Private Sub CreateFlyoutTips()

        Dim tipControl As Control
        Dim tipTitle As String
        Dim tipText As StringBuilder

        'Remove existing flyout tips and add new ones
        For Each PossibleInfo As Control In Me.Controls
            ' Only flyout tip controls are removed. Every other child control stays in place.
            If TypeOf PossibleInfo Is RENVEVIATooltipFlyout Then Me.Controls.Remove(PossibleInfo)
        Next

        tipControl = PIC_HelpModes
        tipTitle = "Sectioning Mode"
        tipText = New StringBuilder
        tipText.Append("<b>Automatic</b> <color=green>[Recommended]</color> will automatically section the model at runtime, such that the maximum absolute variance is below the indicated limit.</br></br>")
        tipText.Append("<b>Fixed Count</b> forces the controlling pipe to contain the indicated number of sections. Actual variance may exceed the indicated limit.</br></br>")
        tipText.Append("<b>Fixed Time Step</b> <color=red>[Advanced]</color> Forces a time step by adjusting variance as much as required. Actual variance may exceed the indicated limit.")
        tipText.Append("This mode can be useful to reduce model runtime if higher variances in some pipes are acceptable.")
        ' The tip text uses b, color and br markup, and the flyout shows it as formatted text.
        RENVEVIATooltipFlyout.CreateFlyoutTip(tipControl, Me, New RENVEVIATipData With {.Title = tipTitle, .ShortDescription = tipText.ToString}, Nothing, DevExpress.Utils.BeakPanelBeakLocation.Left, 1, 250)

        tipControl = PIC_HelpVariance
        tipTitle = "Maximum Allowed Absolute Variance"
        tipText = New StringBuilder
        tipText.Append("To enforce a uniform time step, calculated wavespeeds for pipes must be modified. ")
        tipText.Append("This setting dictates the maximum allowance for this modification to the wavespeed, before additional sections must be added.</br></br>")
        tipText.Append("It is recommended to keep the default limit of 10%. Lower values of variance do not necessarily equate to more accurate results.")
        RENVEVIATooltipFlyout.CreateFlyoutTip(tipControl, Me, New RENVEVIATipData With {.Title = tipTitle, .ShortDescription = tipText.ToString}, Nothing, DevExpress.Utils.BeakPanelBeakLocation.Left, 1, 250)

        tipControl = PIC_HelpJoin
        tipTitle = "Joining Pipes and Junctions"
        tipText = New StringBuilder
        tipText.Append("Short pipes can dramatically increase the number of sections required in a model. ")
        tipText.Append("Often, these short pipes are connected to static junctions that add a minor amount of pressure loss. ")
        tipText.Append("These types of junctions can sometimes be eliminated by <b>joining</b> the upstream and downstream pipe, lumping losses into the new pipe. ")
        tipText.Append("This can have the effect of substantially shortening model run time. ")
        RENVEVIATooltipFlyout.CreateFlyoutTip(tipControl, Me, New RENVEVIATipData With {.Title = tipTitle, .ShortDescription = tipText.ToString}, Nothing, DevExpress.Utils.BeakPanelBeakLocation.Left, 1, 250)

    End Sub

    ''' <summary>
    ''' Defines eight typed, read-only columns. PopulateColumns then creates a grid column for each
    ''' one, and those grid columns are looked up by field name below. The PipeTag column is tagged
    ''' "Header" so that the custom painter draws it like a row header.
    ''' </summary>
    Private Sub ConfigureDetailTable()

        DetailTable = New DataTable("DetailTable")
        With DetailTable.Columns
            Dim tmpColumn As DataColumn

            tmpColumn = .Add("PipeTag")
            tmpColumn.DataType = GetType(Integer)
            tmpColumn.ReadOnly = True

            tmpColumn = .Add("Length")
            tmpColumn.DataType = GetType(Single)
            tmpColumn.ReadOnly = True

            tmpColumn = .Add("Wavespeed")
            tmpColumn.DataType = GetType(Single)
            tmpColumn.ReadOnly = True

            tmpColumn = .Add("IdealNumberOfSections")
            tmpColumn.DataType = GetType(Single)
            tmpColumn.ReadOnly = True

            tmpColumn = .Add("IntegerNumberOfSections")
            tmpColumn.DataType = GetType(Integer)
            tmpColumn.ReadOnly = True

            tmpColumn = .Add("Variance")
            tmpColumn.DataType = GetType(Single)
            tmpColumn.ReadOnly = True

            tmpColumn = .Add("ModifiedWavespeed")
            tmpColumn.DataType = GetType(Single)
            tmpColumn.ReadOnly = True

            tmpColumn = .Add("VarianceIgnored")
            tmpColumn.DataType = GetType(Single)
            tmpColumn.ReadOnly = True
        End With

        'Connect to screens
        GRD_Detail.DataSource = DetailTable
        ' The grid columns are created from the table schema, so the .Item lookups below depend on
        ' these exact column names.
        VIEW_Detail.PopulateColumns(DetailTable)

        'Configure Display
        VIEW_Detail.OptionsCustomization.AllowFilter = False
        VIEW_Detail.OptionsCustomization.AllowGroup = False
        VIEW_Detail.OptionsCustomization.AllowColumnMoving = False
        VIEW_Detail.OptionsView.ShowGroupPanel = False
        VIEW_Detail.OptionsView.ShowIndicator = False
        VIEW_Detail.OptionsView.ColumnHeaderAutoHeight = DevExpress.Utils.DefaultBoolean.True
        VIEW_Detail.OptionsSelection.MultiSelect = True
        VIEW_Detail.OptionsSelection.MultiSelectMode = GridMultiSelectMode.RowSelect

        Dim tmpGridColumn As DevExpress.XtraGrid.Columns.GridColumn
        With VIEW_Detail.Columns

            tmpGridColumn = .Item("PipeTag")
            tmpGridColumn.Caption = "Pipe"
            tmpGridColumn.OptionsColumn.ReadOnly = True
            tmpGridColumn.OptionsColumn.AllowEdit = False
            tmpGridColumn.Tag = "Header"
            tmpGridColumn.Width = 50

            tmpGridColumn = .Item("Length")
            ' Units index 0 goes with the length conversion in AddDetailRow and index 3 with the
            ' wavespeed conversion, so the captions match the converted values.
            tmpGridColumn.Caption = "Length (" & ParameterData.PreferredUnits(0) & ")"
            tmpGridColumn.OptionsColumn.ReadOnly = True
            tmpGridColumn.OptionsColumn.AllowEdit = False
            tmpGridColumn.Width = 60

            tmpGridColumn = .Item("Wavespeed")
            tmpGridColumn.Caption = "Wavespeed (" & ParameterData.PreferredUnits(3) & ")"
            tmpGridColumn.OptionsColumn.ReadOnly = True
            tmpGridColumn.OptionsColumn.AllowEdit = False
            tmpGridColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
            tmpGridColumn.DisplayFormat.FormatString = "N0"
            tmpGridColumn.Width = 80

            tmpGridColumn = .Item("IdealNumberOfSections")
            tmpGridColumn.Caption = "Ideal # of Sections"
            tmpGridColumn.OptionsColumn.ReadOnly = True
            tmpGridColumn.OptionsColumn.AllowEdit = False
            tmpGridColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
            tmpGridColumn.DisplayFormat.FormatString = "N4"
            tmpGridColumn.Width = 70

            tmpGridColumn = .Item("IntegerNumberOfSections")
            tmpGridColumn.Caption = "Integer # of Sections"
            tmpGridColumn.OptionsColumn.ReadOnly = True
            tmpGridColumn.OptionsColumn.AllowEdit = False
            tmpGridColumn.Width = 80

            tmpGridColumn = .Item("Variance")
            tmpGridColumn.Caption = "Variance (Percent)"
            tmpGridColumn.OptionsColumn.ReadOnly = True
            tmpGridColumn.OptionsColumn.AllowEdit = False
            ' Custom sort mode makes the grid call GRDVIEW_Detail_CustomColumnSort for this
            ' column, which compares absolute values.
            tmpGridColumn.SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom
            tmpGridColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
            ' Variance is stored as a fraction. The P3 format multiplies it by 100, so 0.0523 is
            ' shown as 5.230 percent.
            tmpGridColumn.DisplayFormat.FormatString = "P3"
            tmpGridColumn.Width = 70

            tmpGridColumn = .Item("ModifiedWavespeed")
            tmpGridColumn.Caption = "Modified Wavespeed (" & ParameterData.PreferredUnits(3) & ")"
            tmpGridColumn.OptionsColumn.ReadOnly = True
            tmpGridColumn.OptionsColumn.AllowEdit = False
            tmpGridColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
            tmpGridColumn.DisplayFormat.FormatString = "N0"
            tmpGridColumn.Width = 125

            tmpGridColumn = .Item("VarianceIgnored")
            tmpGridColumn.Caption = "Variance Ignored"
            tmpGridColumn.OptionsColumn.ReadOnly = True
            tmpGridColumn.OptionsColumn.AllowEdit = False
            tmpGridColumn.Width = 120
            tmpGridColumn.Visible = False

            ' The column starts hidden and is shown as soon as any pipe from 1 to MaxPipeIndex is
            ' excluded from sectioning. The loop stops at the first such pipe.
            For pipeTag As Integer = 1 To MaxPipeIndex
                If Not PipeObj(pipeTag).IncludeInSectioning Then
                    tmpGridColumn.Visible = True
                    Exit For
                End If
            Next pipeTag

        End With

    End Sub

    ''' <summary>
    ''' Adds one pipe's results to the detail table. Length arrives in feet and both wavespeeds in
    ''' feet per second, and all three are converted to the preferred units. Section counts, the
    ''' variance fraction and the ignored flag are stored unchanged.
    ''' </summary>
    Private Sub AddDetailRow(pipeTag As Integer,
                             length As Single,
                             wavespeed As Single,
                             idealNumberOfSections As Single,
                             integerNumberOfSections As Integer,
                             variance As Single,
                             modifiedWavespeed As Single,
                             varianceWasIgnored As Boolean)

        Dim newRow As DataRow = DetailTable.NewRow
        With newRow
            .Item("PipeTag") = pipeTag
            .Item("Length") = length * GetConversionFactor(YUnitTypeEnum.yLength, "feet", ParameterData.PreferredUnits(0))
            .Item("Wavespeed") = wavespeed * GetConversionFactor(YUnitTypeEnum.yWavespeed, "feet/sec", ParameterData.PreferredUnits(3))
            .Item("IdealNumberOfSections") = idealNumberOfSections
            .Item("IntegerNumberOfSections") = integerNumberOfSections
            .Item("Variance") = variance
            .Item("ModifiedWavespeed") = modifiedWavespeed * GetConversionFactor(YUnitTypeEnum.yWavespeed, "feet/sec", ParameterData.PreferredUnits(3))
            .Item("VarianceIgnored") = varianceWasIgnored
        End With
        DetailTable.Rows.Add(newRow)

    End Sub

#End Region

#Region " Overrides "

    ''' <summary>
    ''' Tests form entries and highlights and flags invalid entries as required.
    ''' </summary>
    Private Sub ValidateControlInputs()

        'Sections in Controlling Pipe
        If OPT_ModeSpecifiedSectioning.Checked Then

            Dim cntrlToValidate As Control = TXT_FixedCountSectionCount
            Dim validationFunctions As New List(Of Func(Of String))
            validationFunctions.Add(Function() Junction_Mod.ValidateRequiredInput(TXT_FixedCountSectionCount))
            validationFunctions.Add(Function() Junction_Mod.ValidateNumericInput(TXT_FixedCountSectionCount))
            validationFunctions.Add(Function() CommonControls.ValidateParameterMagnitude(TXT_FixedCountSectionCount, "Sections in Controlling Pipe", 1, magnitudeValueTypeEnum.magnitudeGreaterThanOrEqualTo, 1, magnitudeValueTypeEnum.magnitudeNoMinimum))
            ' Integer.TryParse on the raw text rejects decimal entries such as "2.5", even when
            ' the numeric check accepts them.
            validationFunctions.Add(Function()
                                        'Must check original text box because control name tied to input data - but sometimes control defaults to suffix instead of just number
                                        Dim sectionCount As Integer
                                        If Not Integer.TryParse(TXT_FixedCountSectionCount.Text, sectionCount) Then
                                            Return "Specified section count must be an integer."
                                        End If
                                        Return Nothing
                                    End Function)

            ' ValidateInput receives the list of checks together with the invalid-input tooltip.
            ' The control reference is then assigned back to the box field.
            ValidateInput(cntrlToValidate, validationFunctions, TTP_InputInvalid)
            TXT_FixedCountSectionCount = cntrlToValidate
        Else
            ' When this mode is not selected, its box is not validated and its undefined icon is
            ' hidden.
            HideControlUndefinedIcon(TXT_FixedCountSectionCount)
        End If

        'Fixed Time Step
        If OPT_ModeSpecifiedTimeStep.Checked Then

            Dim cntrlToValidate As Control = TXT_FixedTimeStepTimeStep
            Dim validationFunctions As New List(Of Func(Of String))
            validationFunctions.Add(Function() Junction_Mod.ValidateRequiredInput(TXT_FixedTimeStepTimeStep))
            validationFunctions.Add(Function()
                                        Dim timeStepSeconds As Single
                                        ' Checks EditValue the same way UpdateFixedTimeStepSection
                                        ' does. For example, "-0.001" fails with the
                                        ' greater-than-zero message, and "abc" fails with the
                                        ' number message.
                                        If Not Single.TryParse(TXT_FixedTimeStepTimeStep.EditValue.ToString, timeStepSeconds) Then
                                            Return "Time Step must be a number."
                                        ElseIf timeStepSeconds <= 0 Then
                                            Return "Time Step must be greater than zero."
                                        End If
                                        Return Nothing
                                    End Function)

            ValidateInput(cntrlToValidate, validationFunctions, TTP_InputInvalid)
            TXT_FixedTimeStepTimeStep = cntrlToValidate
        Else
            HideControlUndefinedIcon(TXT_FixedTimeStepTimeStep)
        End If

        'Maximum Allowed Variance
        If OPT_VarianceUserDefined.Checked Then

            Dim cntrlToValidate As Control = TXT_MaxAllowedAbsPercentVariance
            Dim validationFunctions As New List(Of Func(Of String))
            validationFunctions.Add(Function() Junction_Mod.ValidateRequiredInput(TXT_MaxAllowedAbsPercentVariance))
            validationFunctions.Add(Function() Junction_Mod.ValidateNumericInput(TXT_MaxAllowedAbsPercentVariance))
            ' The value must be strictly greater than zero, which matches the positive check in
            ' UpdateAllowedFractionalVariance.
            validationFunctions.Add(Function() CommonControls.ValidateParameterMagnitude(TXT_MaxAllowedAbsPercentVariance, "Maximum Allowed Variance", 0, magnitudeValueTypeEnum.magnitudeGreaterThan, 0, magnitudeValueTypeEnum.magnitudeNoMinimum))

            ValidateInput(cntrlToValidate, validationFunctions, TTP_InputInvalid)
            TXT_MaxAllowedAbsPercentVariance = cntrlToValidate
        Else
            HideControlUndefinedIcon(TXT_MaxAllowedAbsPercentVariance)
        End If

    End Sub

#End Region

#Region "    Interface"

    ''' <summary>
    ''' Checks if this form has defined options
    ''' </summary>
    Public Function IsDefined() As Boolean

        ' Uses the same rule as the selection in UpdateSearchOptions: the checked mode must have
        ' an available cached result.
        If OPT_ModeAutomatic.Checked AndAlso AutoSectionAvailable Then
            'Selecting automatic - all good to go!
            IsDefined = True
        ElseIf OPT_ModeSpecifiedSectioning.Checked AndAlso FixedCountSectionAvailable Then
            'Fixed count - all good to go!
            IsDefined = True
        ElseIf OPT_ModeSpecifiedTimeStep.Checked AndAlso FixedTimeStepSectionAvailable Then
            'Fixed time step - all good to go!
            IsDefined = True
        Else
            'No defined options.
            IsDefined = False
        End If

    End Function

    ''' <summary>
    ''' Works out the time step for the checked mode and recalculates the per-pipe rows only when
    ''' the search is ready, the step is positive, and either the step changed or the table is
    ''' empty. It then refreshes the label, the summary boxes and the explanatory note, and enables
    ''' or disables the grid.
    ''' </summary>
    Private Sub UpdateDetails()

        'Make table reflect selected time step.
        Dim timeStepToApplySeconds As Single = -1
        If OPT_ModeAutomatic.Checked Then
            timeStepToApplySeconds = IIf(AutoSectionAvailable, AutoSectionTimeStep, -1)
        ElseIf OPT_ModeSpecifiedSectioning.Checked Then
            timeStepToApplySeconds = IIf(FixedCountSectionAvailable, FixedCountSectionTimeStep, -1)
        ElseIf OPT_ModeSpecifiedTimeStep.Checked Then
            timeStepToApplySeconds = IIf(FixedTimeStepSectionAvailable, FixedTimeStepSectionTimeStep, -1)
        End If

        ' A step of -1 means the mode has no result, so the table is not rebuilt. The empty-table
        ' test forces a rebuild after the rows have been cleared elsewhere.
        Dim newRunNeeded = BackgroundSearch.ReadyToSection AndAlso timeStepToApplySeconds > 0 AndAlso (CurrentDetailTimeStep <> timeStepToApplySeconds OrElse DetailTable.Rows.Count = 0)

        If newRunNeeded Then
            'Update Time Step
            DetailTable.Rows.Clear()

            'Run calculations
            Dim resultsList = BackgroundSearch.CalculateDetails(timeStepToApplySeconds)

            For Each singleResult In resultsList
                AddDetailRow(singleResult.Tag,
                             singleResult.LengthFeet,
                             singleResult.WavespeedFeetPerSecond,
                             singleResult.IdealSectionCount,
                             singleResult.IntegerSectionCount,
                             singleResult.Variance,
                             singleResult.ModifiedWavespeedFeetPerSecond,
                             singleResult.VarianceWasIgnored)
            Next singleResult

            ' Recording the step here lets the next call skip the calculation when the same step
            ' is requested again.
            CurrentDetailTimeStep = timeStepToApplySeconds

        End If

        ' Scrolls back to the first row and focuses it, so each update starts at the top of the
        ' list.
        VIEW_Detail.TopRowIndex = 0
        VIEW_Detail.FocusedRowHandle = 0

        'Sort by pipe tag ascending
        VIEW_Detail.SortInfo.ClearAndAddRange({New GridColumnSortInfo(VIEW_Detail.Columns("PipeTag"), DevExpress.Data.ColumnSortOrder.Ascending)})

        'Update Control Pipe
        If BackgroundSearch.ReadyToSection Then
            ' The label names the controlling pipe as P followed by its tag, for example "Control
            ' (P12)".
            LBL_SectionCounts.Text = "Control (P" & BackgroundSearch.ResultControllingPipeTag.ToString & ")" & vbNewLine & "Section Count"
        Else
            LBL_SectionCounts.Text = "Control (TBD)" & vbNewLine & "Section Count"
        End If

        'Update Auto Details
        If AutoSectionAvailable Then
            ' These summary boxes show the cached values, or TBD when the mode has no result.
            TXT_AutoTimeStep.Text = AutoSectionTimeStep.ToString("0.000 000 000")
            TXT_AutoSectionCount.Text = AutoSectionCount.ToString
            TXT_AutoMaxVariance.Text = AutoSectionMaxAbsFracVariance.ToString("P3")
        Else
            TXT_AutoTimeStep.Text = "TBD"
            TXT_AutoSectionCount.Text = "TBD"
            TXT_AutoMaxVariance.Text = "TBD"
        End If

        'Update Fixed Controlling Pipe Section Count Details
        If FixedCountSectionAvailable Then
            TXT_FixedCountTimeStep.Text = FixedCountSectionTimeStep.ToString("0.000 000 000")
            TXT_FixedCountVariance.Text = FixedCountSectionMaxAbsFracVariance.ToString("P3")
        Else
            TXT_FixedCountTimeStep.Text = "TBD"
            TXT_FixedCountVariance.Text = "TBD"
        End If

        'Update Fixed Time Step Details
        If FixedTimeStepSectionAvailable Then
            TXT_FixedTimeStepSectionCount.Text = FixedTimeStepSectionCount.ToString
            TXT_FixedTimeStepVariance.Text = FixedTimeStepSectionMaxAbsFracVariance.ToString("P3")
        Else
            TXT_FixedTimeStepSectionCount.Text = "TBD"
            TXT_FixedTimeStepVariance.Text = "TBD"
        End If

        'Update Note
        Dim senseNoteText As String
        Dim varianceNoteText As String

        'Force update
        UpdateAllowedFractionalVariance()

        If BackgroundSearch.ReadyToSection Then
            ' Automatic mode needs a valid variance limit. With an invalid limit, this falls
            ' through to the not-fully-defined branch, because the fixed-mode test below does not
            ' match either.
            If OPT_ModeAutomatic.Checked AndAlso AllowedFractionalVarianceValueOK Then

                senseNoteText = "Automatic selection finds the minimum required sections to meet the specified maximum allowable variance."
                ' The comparison is between fractions, for example a selected 0.12 against a limit
                ' of 0.1 gives the red exceeding message.
                If SelectedMaximumVariance > AllowedFractionalVarianceValue Then
                    varianceNoteText = $"The current maximum variance is <b><color=red>{SelectedMaximumVariance:P3}</color></b>, exceeding the limit of <b>{AllowedFractionalVarianceValue:P3}</b>. Show details for more information."
                Else
                    varianceNoteText = $"The current maximum variance is <b><color=green>{SelectedMaximumVariance:P3}</color></b>, within the limit of <b>{AllowedFractionalVarianceValue:P3}</b>"
                End If
                LAY_DetailGrid.Enabled = True

            ElseIf (OPT_ModeSpecifiedSectioning.Checked AndAlso FixedCountSectionAvailable) OrElse (OPT_ModeSpecifiedTimeStep.Checked AndAlso FixedTimeStepSectionAvailable) Then

                ' Multipliers that NearRealNumbers treats as close to 1 give the same-run-time
                ' message. Above 1 the note reports slower, and below 1 it reports the reciprocal
                ' as faster.
                If NearRealNumbers(SelectedMultiplier, 1, 0.99999) Then
                    senseNoteText = String.Format("Current selections result in the same run time as Automatic selection.", SelectedMultiplier)
                ElseIf SelectedMultiplier > 1 Then
                    senseNoteText = $"Current selections result in a run time <b><color=red>{SelectedMultiplier:G3}x slower</color></b> than Automatic selection."
                Else
                    senseNoteText = $"Current selections result in a run time <b><color=green>{1 / SelectedMultiplier:G3}x faster</color></b> than Automatic selection."
                End If

                If SelectedMaximumVariance > AllowedFractionalVarianceValue Then
                    varianceNoteText = $"The current maximum variance is <b><color=red>{SelectedMaximumVariance:P3}</color></b>, exceeding the limit of <b>{AllowedFractionalVarianceValue:P3}</b>. Show details for more information."
                Else
                    varianceNoteText = $"The current maximum variance is <b><color=green>{SelectedMaximumVariance:P3}</color></b>, within the limit of <b>{AllowedFractionalVarianceValue:P3}</b>"
                End If
                LAY_DetailGrid.Enabled = True

            Else
                senseNoteText = "The currently selected options are not fully defined."
                varianceNoteText = ""
                ' When the options are not fully defined, the rows are cleared and the grid is
                ' disabled. The next valid update then rebuilds the table because it is empty.
                DetailTable.Rows.Clear()
                LAY_DetailGrid.Enabled = False

            End If

            LBL_Note.Text = senseNoteText & vbCrLf & vbCrLf & varianceNoteText

        Else
            ' When the search is not ready, the message depends on the analysis type. Transient
            ' analyses report that pipes are undefined, and any other type reports steady state.
            If FORMMDI.AnalysisType = analysisTypeEnum.analysisTypeTransientWH Then
                LBL_Note.Text = "All pipes are not defined, cannot section yet."
            Else
                LBL_Note.Text = "Pipes cannot be sectioned in steady state."
            End If
            DetailTable.Rows.Clear()
            LAY_DetailGrid.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Sorts Variance by absolute value, so -0.12 ranks above 0.05 in magnitude. Ascending order
    ''' then places 0.05 before -0.12. Other columns fall through to the default sort.
    ''' </summary>
    Private Sub GRDVIEW_Detail_CustomColumnSort(sender As Object, e As CustomColumnSortEventArgs)

        'sort variance by absolute value - negative is worse because it reduces sections found
        If e.Column.FieldName = "Variance" Then
            e.Handled = True

            Dim variance1 = Math.Abs(Convert.ToSingle(e.Value1))
            Dim variance2 = Math.Abs(Convert.ToSingle(e.Value2))

            ' Returning 0 for equal magnitudes treats values such as 0.03 and -0.03 as ties.
            If variance1 = variance2 Then e.Result = 0 Else e.Result = If(variance1 > variance2, 1, -1)
        End If

    End Sub

    ''' <summary>
    ''' After any sort, the view returns to the top and focuses the first row, as UpdateDetails
    ''' does.
    ''' </summary>
    Private Sub GRDVIEW_Detail_EndSorting(sender As Object, e As EventArgs)

        VIEW_Detail.TopRowIndex = 0
        VIEW_Detail.FocusedRowHandle = 0

    End Sub

    ''' <summary>
    ''' Shades a row light red when its absolute variance is above the current limit. For example,
    ''' user text "5" gives a cutoff of 0.05, so a row at -0.07 is shaded. Unparsable user text
    ''' leaves every row unshaded.
    ''' </summary>
    Private Sub GRDVIEW_Detail_RowStyle(sender As Object, e As RowStyleEventArgs)

        'If there is invalid input it is not handled and simply cells are not highlighted.
        Dim varCutoff As Single
        If OPT_Variance10Percent.Checked OrElse Single.TryParse(TXT_MaxAllowedAbsPercentVariance.Text, varCutoff) Then

            ' The standard option fixes the cutoff at 0.1. Otherwise the parsed percent is divided
            ' by 100.
            varCutoff = If(OPT_Variance10Percent.Checked, 0.1!, varCutoff / 100.0!)
            Dim variance = Math.Abs(Convert.ToSingle(VIEW_Detail.GetRowCellValue(e.RowHandle, "Variance")))

            'apply red background to failed variance parameters
            If variance > varCutoff Then e.Appearance.BackColor = Color.FromArgb(255, 182, 193)
        End If

    End Sub

    ''' <summary>
    ''' Positions the mode radios and result boxes for one of two layouts, chosen by
    ''' GeneralPref.ShowSectioningDetails. The detailed layout shows section count, time step and
    ''' variance columns at x 115, 215 and 315 under header labels, plus the detail grid. The
    ''' compact layout shows only the two editable inputs and hides the grid.
    ''' </summary>
    Private Sub Arrange()

        'Determine mode
        TXT_MaxAllowedAbsPercentVariance.Enabled = OPT_VarianceUserDefined.Checked

        'Update visibility
        Dim radioX As Integer
        Dim mode1X As Integer
        Dim mode2X As Integer
        Dim varX As Integer
        Dim noteX As Integer
        Dim mode1Y As Integer
        Dim radioY As Integer
        Dim mode2Y As Integer
        Dim mode3Y As Integer
        If GeneralPref.ShowSectioningDetails Then 'arrangement based on visibility of data table
            radioX = 10
            mode1X = 115
            mode2X = 215
            varX = 315
            ' In this layout, noteX holds the x position of the note label.
            noteX = 415

            ' Headers sit at y 12, and the three mode rows at 40, 63 and 86. Each radio is placed
            ' 2 pixels lower than its row so it lines up with the boxes.
            mode1Y = 12
            radioY = 40
            mode2Y = 63
            mode3Y = 86

            LBL_SectionCounts.Visible = True
            TXT_AutoSectionCount.Visible = True
            TXT_FixedCountSectionCount.Visible = True
            TXT_FixedTimeStepSectionCount.Visible = True

            LBL_TimeSteps.Visible = True
            TXT_AutoTimeStep.Visible = True
            TXT_FixedCountTimeStep.Visible = True
            TXT_FixedTimeStepTimeStep.Visible = True

            LBL_Variances.Visible = True
            TXT_AutoMaxVariance.Visible = True
            TXT_FixedCountVariance.Visible = True
            TXT_FixedTimeStepVariance.Visible = True

            OPT_ModeAutomatic.Location = New Point(radioX, radioY + 2)
            OPT_ModeSpecifiedSectioning.Location = New Point(radioX, mode2Y + 2)
            OPT_ModeSpecifiedTimeStep.Location = New Point(radioX, mode3Y + 2)

            LBL_SectionCounts.Location = New Point(mode1X, mode1Y)
            TXT_AutoSectionCount.Location = New Point(mode1X, radioY)
            TXT_FixedCountSectionCount.Location = New Point(mode1X, mode2Y)
            TXT_FixedTimeStepSectionCount.Location = New Point(mode1X, mode3Y)

            LBL_TimeSteps.Location = New Point(mode2X, mode1Y)
            TXT_AutoTimeStep.Location = New Point(mode2X, radioY)
            TXT_FixedCountTimeStep.Location = New Point(mode2X, mode2Y)
            TXT_FixedTimeStepTimeStep.Location = New Point(mode2X, mode3Y)

            LBL_Variances.Location = New Point(varX, mode1Y)
            TXT_AutoMaxVariance.Location = New Point(varX, radioY)
            TXT_FixedCountVariance.Location = New Point(varX, mode2Y)
            TXT_FixedTimeStepVariance.Location = New Point(varX, mode3Y)

            OPT_ModeAutomatic.Text = "Automatic:"
            OPT_ModeSpecifiedSectioning.Text = "Fixed Count:"
            OPT_ModeSpecifiedTimeStep.Text = "Fixed Time Step:"
            LBL_Note.Location = New Point(noteX, radioY)

            ' The panel is fixed at 120 pixels tall in the detailed layout and at 100 pixels in
            ' the compact one.
            LAY_DetailGrid.Visibility = DevExpress.XtraLayout.Utils.LayoutVisibility.Always
            LAY_Mode.MinSize = New Size(0, 120)
            LAY_Mode.MaxSize = New Size(0, 120)
        Else 'arrangement based on lack of visibility of data table
            radioX = 10
            mode1X = 195
            mode2X = 295
            radioY = 15
            mode2Y = 38
            mode3Y = 61

            LBL_SectionCounts.Visible = False
            TXT_AutoSectionCount.Visible = False
            ' In the compact layout, the only visible boxes are the fixed count input and the
            ' fixed time step input. Both sit in the first column, beside their radios.
            TXT_FixedCountSectionCount.Visible = True
            TXT_FixedTimeStepSectionCount.Visible = False

            LBL_TimeSteps.Visible = False
            TXT_AutoTimeStep.Visible = False
            TXT_FixedCountTimeStep.Visible = False
            TXT_FixedTimeStepTimeStep.Visible = True

            LBL_Variances.Visible = False
            TXT_AutoMaxVariance.Visible = False
            TXT_FixedCountVariance.Visible = False
            TXT_FixedTimeStepVariance.Visible = False

            OPT_ModeAutomatic.Location = New Point(radioX, radioY + 2)
            OPT_ModeSpecifiedSectioning.Location = New Point(radioX, mode2Y + 2)
            OPT_ModeSpecifiedTimeStep.Location = New Point(radioX, mode3Y + 2)

            TXT_FixedCountSectionCount.Location = New Point(mode1X, mode2Y)
            TXT_FixedTimeStepTimeStep.Location = New Point(mode1X, mode3Y)

            LBL_Note.Location = New Point(mode2X, radioY)

            ' The compact layout has no column headers, so the radio labels spell out what each
            ' input means.
            OPT_ModeSpecifiedSectioning.Text = "Fixed Control Pipe Section Count:"
            OPT_ModeAutomatic.Text = "Automatic"
            OPT_ModeSpecifiedTimeStep.Text = "Fixed Time Step (seconds):"

            LAY_DetailGrid.Visibility = DevExpress.XtraLayout.Utils.LayoutVisibility.Never
            LAY_Mode.MinSize = New Size(0, 100)
            LAY_Mode.MaxSize = New Size(0, 100)
        End If

    End Sub

    ''' <summary>
    ''' LayoutChanged makes the view redraw, which runs the row style handler again with the current
    ''' limit.
    ''' </summary>
    Private Sub RefreshRowStyles()

        VIEW_Detail.LayoutChanged()

    End Sub

    ''' <summary>
    ''' Opens the join dialog. If OK was pressed and the pipe count fell, the parent form is told
    ''' that a combine is queued, the join info is refreshed and the output stations are resized. In
    ''' every case the search is then rebuilt.
    ''' </summary>
    Private Sub JoinPipesClicked()

        'Join Pipes
        Dim maxPipeIndexOld As Integer = MaxPipeIndex
        Dim formJoinPipes As New JoinPipes_Form(JoinManager, True)
        formJoinPipes.ShowDialog(Me)

        ' Comparing MaxPipeIndex with its value from before the dialog is what shows that pipes
        ' were actually combined.
        If formJoinPipes.DialogResult = DialogResult.OK AndAlso MaxPipeIndex < maxPipeIndexOld Then 'OK pressed - establishes pipe table has been altered
            If ParentForm IsNot Nothing Then DirectCast(ParentForm, AnalysisSetup_Form).CombinePipesQueued += 1
            SetJoinInfo()
            UCSectioningData.ResizeOutputStations()
        End If
        formJoinPipes.Dispose()

        'Update valid sectioning options
        BackgroundSearch = New SectionSearch(PipeObj, MaxPipeIndex, FORMMDI.AnalysisType <> analysisTypeEnum.analysisTypeTransientWH)
        CurrentDetailTimeStep = -1
        FixedCountSectionCount = -1
        FixedTimeStepSectionTimeStep = -1
        UpdateSearchOptions()

    End Sub

    ''' <summary>
    ''' A fresh JoinManager counts the joinable junctions in the current model. For example, 1 gives
    ''' "1 Junction Can Be Joined" and 0 disables the button.
    ''' </summary>
    Private Sub SetJoinInfo()
        JoinManager = New JoinPipes.JoinManager
        Dim numberCanJoin As Integer = JoinManager.GetNumberCombinableJunctions
        LBL_NumberOfJoinableJunctions.Text = numberCanJoin.ToString & If(numberCanJoin = 1, " Junction Can Be Joined", " Junctions Can Be Joined")
        BTN_JoinPipesJunctions.Enabled = (numberCanJoin > 0)
    End Sub

    Private Sub VIEW_Detail_CustomColumnDisplayText(sender As Object, e As CustomColumnDisplayTextEventArgs)

        If e.Column.FieldName = "VarianceIgnored" Then
            ' A True flag shows as "Ignored". Any other value shows as blank.
            e.DisplayText = If(CBool(e.Value) = True, "Ignored", "")
        End If

    End Sub

    ''' <summary>
    ''' Restores the built-in defaults. Handlers are attached by now, so each assignment fires its
    ''' change handler and the search options refresh several times.
    ''' </summary>
    Private Sub ApplyDefaultsImpulse()

        TXT_FixedCountSectionCount.Text = "1"
        TXT_FixedTimeStepTimeStep.Text = "0.0001"
        TXT_MaxAllowedAbsPercentVariance.Text = "10"
        OPT_ModeAutomatic.Checked = True
        OPT_Variance10Percent.Checked = True

    End Sub

    Private Sub ApplyDefaultsUser()

        'Check data set in current UI
        Dim intError As Integer
        ' CheckINIFile reports through intError. Values are read only when it returns 0, and
        ' otherwise the UI is left unchanged.
        CheckINIFile(intError)
        If intError = 0 Then
            Dim ReadSectData As New SectioningProperties
            Read_INI_Sectioning(ReadSectData)

            'Read values from INI into UI
            TXT_FixedCountSectionCount.Text = ReadSectData.FixedSectionCount.ToString
            TXT_FixedTimeStepTimeStep.Text = ReadSectData.FixedTimeStepSeconds.ToString
            TXT_MaxAllowedAbsPercentVariance.Text = ReadSectData.UserVariancePercent.ToString

            'Set radio button for mode
            Select Case ReadSectData.SearchMode
                Case SectioningProperties.SearchModes.Automatic
                    OPT_ModeAutomatic.Checked = True
                Case SectioningProperties.SearchModes.FixedSectionCount
                    OPT_ModeSpecifiedSectioning.Checked = True
                Case SectioningProperties.SearchModes.FixedTimeStep
                    OPT_ModeSpecifiedTimeStep.Checked = True
                Case Else
                    ' A mode outside the three known values throws NotImplementedException.
                    ' LoadData follows the same rule.
                    Throw New NotImplementedException
            End Select

            'Variance
            OPT_Variance10Percent.Checked = ReadSectData.UseStandardVariance
            ' Both variance radios are set explicitly, so the matching option ends up checked
            ' whichever way the stored flag points.
            OPT_VarianceUserDefined.Checked = Not ReadSectData.UseStandardVariance
        End If

    End Sub

    ''' <summary>
    ''' Asks for confirmation with No as the default button. TransferData runs first, so
    ''' SectioningData holds the on-screen values before Write_INI_Sectioning is called. Any
    ''' exception is reported through ShowMessage.
    ''' </summary>
    Private Sub SetDefaultsUser()

        Try
            'confirm that user wants to change defaults and negate previous changes
            Dim strMsgText As String = "Setting current window sectioning preferences as the default will erase all previous user default settings. Are you sure you want to change the user defaults?"
            If ShowMessage(strMsgText, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, Me, HelpSource.HelpEnum.None, MessageBoxDefaultButton.Button2, Nothing, Nothing) = DialogResult.Yes Then
                TransferData()
                Write_INI_Sectioning()
            End If
        Catch ex As Exception
            ShowMessage(ex, Nothing, "")
        End Try

    End Sub

    ''' <summary>
    ''' Fills the inputs from SectioningData and the details checkbox from GeneralPref. The
    ''' constructor calls this before handlers are attached, so no searches run yet.
    ''' </summary>
    Private Sub LoadData()

        'Load Data
        CHK_ShowDetails.Checked = GeneralPref.ShowSectioningDetails

        'INI data
        TXT_FixedCountSectionCount.Text = SectioningData.FixedSectionCount.ToString()
        TXT_FixedTimeStepTimeStep.Text = SectioningData.FixedTimeStepSeconds.ToString()
        TXT_MaxAllowedAbsPercentVariance.Text = SectioningData.UserVariancePercent.ToString()

        Select Case SectioningData.SearchMode
            Case SectioningProperties.SearchModes.Automatic
                OPT_ModeAutomatic.Checked = True
            Case SectioningProperties.SearchModes.FixedSectionCount
                OPT_ModeSpecifiedSectioning.Checked = True
            Case SectioningProperties.SearchModes.FixedTimeStep
                OPT_ModeSpecifiedTimeStep.Checked = True
            Case Else
                Throw New NotImplementedException
        End Select

        OPT_Variance10Percent.Checked = SectioningData.UseStandardVariance
        ' The user-defined option is set as the opposite of the standard one, so exactly one
        ' variance option ends up checked.
        OPT_VarianceUserDefined.Checked = Not OPT_Variance10Percent.Checked

    End Sub

    ''' <summary>
    ''' Copies the inputs into SectioningData. A number that fails to parse or is not positive
    ''' leaves the stored value as it was, so "0" sections keeps the previous count. With no mode
    ''' radio checked, the search mode is unchanged. UCSectioningData is then synced.
    ''' </summary>
    Friend Sub TransferData()

        'Transfers data from local to object data and through the object, the database

        'Fixed Number of Sections
        Dim userSectionTest As Integer
        If Integer.TryParse(TXT_FixedCountSectionCount.Text, userSectionTest) AndAlso userSectionTest > 0 Then
            SectioningData.FixedSectionCount = userSectionTest
        End If

        'Fixed Time Step
        Dim userTimeStep As Single
        If Single.TryParse(TXT_FixedTimeStepTimeStep.Text, userTimeStep) AndAlso userTimeStep > 0 Then
            SectioningData.FixedTimeStepSeconds = userTimeStep
        End If

        'User Variance
        Dim userVariance As Single
        If Single.TryParse(TXT_MaxAllowedAbsPercentVariance.Text, userVariance) AndAlso userVariance > 0 Then
            SectioningData.UserVariancePercent = userVariance
        End If

        'Mode and Variance Check
        If OPT_ModeAutomatic.Checked Then
            SectioningData.SearchMode = SectioningProperties.SearchModes.Automatic
        ElseIf OPT_ModeSpecifiedSectioning.Checked Then
            SectioningData.SearchMode = SectioningProperties.SearchModes.FixedSectionCount
        ElseIf OPT_ModeSpecifiedTimeStep.Checked Then
            SectioningData.SearchMode = SectioningProperties.SearchModes.FixedTimeStep
        End If
        SectioningData.UseStandardVariance = OPT_Variance10Percent.Checked

        ' Syncing runs after every SectioningData field has been written, so it picks up the full
        ' set of values.
        UCSectioningData.SyncInternalData()

    End Sub

    ''' <summary>
    ''' Sections the pipes from SectioningData when the panel is disposed. On-screen values reach
    ''' SectioningData only through TransferData.
    ''' </summary>
    Private Sub AS_Sectioning_bUC_Disposed(sender As Object, e As EventArgs)

        'Section Data Using Current Settings
        SectionSearch.ExecuteSectionSearchAndApplyToPipes(SectioningData, TransientControl, PipeObj, MaxPipeIndex, 0.0!)

    End Sub

#End Region

#Region " DevExpress Grid to ComponentOne Grid Style "

    ''' <summary>
    ''' Paint handler that restyles the detail grid. It gives cells light outlines, draws the
    ''' Header-tagged first column and the column headers as raised panels, and finishes with a
    ''' two-pixel sunken border. It exits early if the sender, its main view or the view info is not
    ''' of the expected grid type.
    ''' </summary>
    Private Sub DevExpressGridToComponentOneStyle(ByVal sender As Object, ByVal e As DevExpress.XtraGrid.PaintExEventArgs)

        Dim tmpGrid As DevExpress.XtraGrid.GridControl = Nothing
        Dim tmpView As DevExpress.XtraGrid.Views.Grid.GridView = Nothing
        tmpGrid = TryCast(sender, DevExpress.XtraGrid.GridControl)

        If tmpGrid Is Nothing Then Exit Sub
        tmpView = TryCast(tmpGrid.MainView, DevExpress.XtraGrid.Views.Grid.GridView)
        If tmpView Is Nothing Then Exit Sub

        ' These view options are set on every paint, before any drawing, so the grid keeps this
        ' look even if they are changed elsewhere.
        tmpView.OptionsBehavior.AllowPartialRedrawOnScrolling = False
        tmpView.Appearance.Empty.BackColor = SystemColors.AppWorkspace
        tmpView.OptionsView.ColumnAutoWidth = False

        'Make it look like a plain winform control.
        tmpView.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Style3D

        'Set the color of the header panel.
        tmpView.Appearance.HeaderPanel.BackColor = SystemColors.Control
        tmpView.Appearance.HeaderPanel.ForeColor = Color.Black
        tmpView.Appearance.HeaderPanel.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        tmpView.Appearance.HeaderPanel.BorderColor = SystemColors.Control

        'Set the color of the first column.
        tmpView.Columns(0).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        tmpView.Columns(0).AppearanceCell.BackColor = SystemColors.Control
        tmpView.Columns(0).AppearanceCell.BorderColor = Color.Black
        tmpView.Columns(0).AppearanceCell.Options.UseBorderColor = True

        ' Obtain an instance of the GridViewInfo object.
        Dim tmpInfo As GridViewInfo = TryCast(tmpView.GetViewInfo(), GridViewInfo)
        If tmpInfo Is Nothing Then
            Exit Sub
        End If

        Dim tmpDataInfo As GridDataRowInfo

        For Each rowInfo As GridRowInfo In tmpInfo.RowsInfo
            tmpDataInfo = DirectCast(rowInfo, GridDataRowInfo)

            For Each cellInfo As GridCellInfo In tmpDataInfo.Cells
                ' Cells outside the column tagged "Header" get light right and bottom lines only,
                ' which draws a faint grid.
                If cellInfo.Column Is Nothing OrElse cellInfo.Column.Tag IsNot "Header" Then ' cell is not in the first column

                    'Draw an outline for each cell.
                    Dim tmpColor = SystemColors.Control
                    e.Cache.DrawLine(cellInfo.Bounds.Right, cellInfo.Bounds.Top, cellInfo.Bounds.Right, cellInfo.Bounds.Bottom, tmpColor, 1)
                    e.Cache.DrawLine(cellInfo.Bounds.Left, cellInfo.Bounds.Bottom, cellInfo.Bounds.Right, cellInfo.Bounds.Bottom, tmpColor, 1)
                Else
                    'Draw an outline for each cell in the first column.
                    Dim tmpColor = SystemColors.ControlDark
                    ' The rectangle is enlarged by one pixel on each side, so neighbouring header
                    ' cells share a dark border.
                    e.Cache.DrawRectangle(cellInfo.Bounds.X - 1, cellInfo.Bounds.Y - 1, cellInfo.Bounds.Width + 2, cellInfo.Bounds.Height + 2, tmpColor, 1)

                    'Set the color of focused cells.
                    If tmpView.Tag Is "HighlightFocused" Then
                        Dim tmpColor2 = If((rowInfo.RowState.HasFlag(GridRowCellState.Focused)), SystemColors.ControlDark, SystemColors.Control)
                        Dim focText As String = cellInfo.CellValue.ToString
                        e.Cache.FillRectangle(New SolidBrush(tmpColor2), cellInfo.Bounds.X, cellInfo.Bounds.Y, cellInfo.Bounds.Width, cellInfo.Bounds.Height)
                        e.Cache.DrawString(focText, cellInfo.Appearance.GetFont(), Color.Black, cellInfo.Bounds, cellInfo.Appearance.GetStringFormat())
                    End If
                End If
            Next cellInfo
        Next rowInfo

        ' Each column header is filled, outlined and given its caption again. Visible inner
        ' elements, such as sort glyphs, are repainted over the fill.
        For Each colInfo As DevExpress.XtraGrid.Drawing.GridColumnInfoArgs In tmpInfo.ColumnsInfo
            e.Cache.FillRectangle(SystemColors.Control, colInfo.Bounds)
            e.Cache.DrawRectangle(colInfo.Bounds.X - 1, colInfo.Bounds.Y - 1, colInfo.Bounds.Width + 2, colInfo.Bounds.Height + 1, SystemColors.ControlDark, 1)
            e.Cache.DrawString(colInfo.Caption, colInfo.Appearance.GetFont(), Color.Black, colInfo.CaptionRect, colInfo.Appearance.GetStringFormat())

            For Each element As DevExpress.Utils.Drawing.DrawElementInfo In colInfo.InnerElements
                If Not element.Visible Then
                    Continue For
                End If

                DevExpress.Utils.Drawing.ObjectPainter.DrawObject(e.Cache, element.ElementPainter, element.ElementInfo)
            Next element
        Next colInfo

        ' The outer lines draw the top and left edges dark and the bottom and right edges in the
        ' lightest color. The inner lines repeat this pattern one pixel in, darker and lighter,
        ' which gives a two-pixel sunken edge.
        e.Cache.DrawLine(tmpInfo.Bounds.Left, tmpInfo.Bounds.Top, tmpInfo.Bounds.Right, tmpInfo.Bounds.Top, SystemColors.ControlDark, 1)
        e.Cache.DrawLine(tmpInfo.Bounds.Left, tmpInfo.Bounds.Top, tmpInfo.Bounds.Left, tmpInfo.Bounds.Bottom, SystemColors.ControlDark, 1)
        e.Cache.DrawLine(tmpInfo.Bounds.Left, tmpInfo.Bounds.Bottom - 1, tmpInfo.Bounds.Right - 1, tmpInfo.Bounds.Bottom - 1, SystemColors.ControlLightLight, 1)
        e.Cache.DrawLine(tmpInfo.Bounds.Right - 1, tmpInfo.Bounds.Bottom - 1, tmpInfo.Bounds.Right - 1, tmpInfo.Bounds.Top, SystemColors.ControlLightLight, 1)
        e.Cache.DrawLine(tmpInfo.Bounds.Left + 1, tmpInfo.Bounds.Top + 1, tmpInfo.Bounds.Right - 3, tmpInfo.Bounds.Top + 1, SystemColors.ControlDarkDark, 1)
        e.Cache.DrawLine(tmpInfo.Bounds.Left + 1, tmpInfo.Bounds.Top + 1, tmpInfo.Bounds.Left + 1, tmpInfo.Bounds.Bottom - 3, SystemColors.ControlDarkDark, 1)
        e.Cache.DrawLine(tmpInfo.Bounds.Left + 1, tmpInfo.Bounds.Bottom - 2, tmpInfo.Bounds.Right - 2, tmpInfo.Bounds.Bottom - 2, SystemColors.ControlLight, 1)
        e.Cache.DrawLine(tmpInfo.Bounds.Right - 2, tmpInfo.Bounds.Bottom - 2, tmpInfo.Bounds.Right - 2, tmpInfo.Bounds.Top + 1, SystemColors.ControlLight, 1)

    End Sub

#End Region

End Class
