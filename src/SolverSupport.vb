Imports System.Text

''' <summary>The state and helpers the transient solver shares with the rest of the program.</summary>
Partial Public Module GlobalDeclarations

    Public Enum SolutionStageEnum
        SolutionNone = 0
        TransientRunning = 1
        SolutionTerminated = 2
        SolutionError = 3
        SolutionDone = 4
    End Enum

    ''' <summary>How far the solution got.</summary>
    Public SolutionStage As SolutionStageEnum
    ''' <summary>The program runs a batch (no dialogs; messages go to the batch log).</summary>
    Public BatchMode As Boolean
    Public BatchFileError As Boolean
    ''' <summary>The lines of the batch log.</summary>
    Public ReadOnly BatchErrors As New List(Of String)
    Public PipesSupportPartiallyFull As Boolean
    ''' <summary>The error that halted the transient (an exception).</summary>
    Public HaltingTransientError As SolveMod.SolverErrorEnum
    ''' <summary>Run-time errors are trapped (resumed) in EXE mode.</summary>
    Public ErrorTrap As Boolean
    ''' <summary>Infinite pipes: 0 the newer method, 1 the older.</summary>
    Public InfinitePipeMethod As Integer
    ''' <summary>The marker of a section with no cavity.</summary>
    Public Const OOON_VV As Double = -1.0
    Public VacValveMgsShown As Boolean
    Public AutoVaryValveSearchMaxTime_ms As Double, AutoVaryCurrentCycleTime_ms As Double
    ''' <summary>Rows of the output's pipe and junction tables → the object's index (1-based, sorted by number).</summary>
    Public PipeIndexFromRow() As Integer = {0}
    Public JctIndexFromRow() As Integer = {0}
    Public PipeTagArray() As Integer = {0}
    ''' <summary>The junctions of one type, by the type's own count (pumps, tees, air valves).</summary>
    Public JctPump() As JunctionOfType = {}
    Public JctTeeWye() As JunctionOfType = {}
    Public JcAirtValve() As JunctionOfType = {}
    Public FORMOutput As New OutputState

    ''' <summary>A junction of a type: its index, and the junction itself.</summary>
    Public Class JunctionOfType
        Public JctIndex As Integer
        Public ReadOnly Property JPump As Pump
            Get
                Return JctObj(JctIndex).JPump
            End Get
        End Property
        Public ReadOnly Property JTeeWye As TeeWye
            Get
                Return JctObj(JctIndex).JTeeWye
            End Get
        End Property
    End Class

    ''' <summary>The output window's state.</summary>
    Public Class OutputState
        Public WarningLevel As Integer
        ''' <summary>"Time = 1.5 sec" for an output step.</summary>
        Public Function CurrentTimeText(TimeStep As Integer, WithUnits As Boolean) As String
            Dim T = TimeStep * TransientControl.Frequency * SectioningData.TimeStep + TransientControl.StartTimeSeconds
            Return "Time = " & FormattedNumber(T) & " sec"
        End Function
    End Class

    ''' <summary>Adds a line to the batch log.</summary>
    Public Sub AddStringToBatchErrorArray(Text As String)
        BatchErrors.Add(Text)
    End Sub

    ''' <summary>The ambient pressure (psia) at an elevation (ft): the system's, less the air column above.</summary>
    Public Function GetPAmbientAt(Location As PressureAmbientLocationEnum, Optional Reserved1 As Double = 0, Optional Reserved2 As Double = 0, Optional ElevationFt As Double = 0, Optional Reserved3 As Double = 0) As Double
        Dim P0 = If(SystemData Is Nothing, AtmosphericPressure_psia, Units_Mod.ConvertPressure(SystemData.AmbientPressure, SystemData.AmbientPressureUnits, "psia"))
        ' Standard atmosphere: p = p0 (1 - 6.8756e-6 z)^5.2559 with z in ft.
        Return P0 * Math.Pow(Math.Max(0, 1 - 0.0000068756 * ElevationFt), 5.2559)
    End Function

    ''' <summary>The pipe whose area a junction's loss is based on: its first pipe.</summary>
    Public Function GetPipeIndexForArea(jct As Integer) As Integer
        Return JctObj(jct).PipeIndex(1)
    End Function

    ''' <summary>The junction's restricted flow area (ft²); 0 when not restricted.</summary>
    Public Function GetJctRestrictedArea(jct As Integer) As Double
        Return 0
    End Function

    ''' <summary>The Cv (gpm/√psi) of a loss K based on a pipe's flow area.</summary>
    Public Function Cv_From_K_Fathom(Pipe As Integer, K As Double, Dia As Integer) As Double
        If K <= 0 Then Return -1
        Dim A = PipeObj(Pipe).Area(Dia)
        ' ΔP = K ṁ²/(2 gc ρ A² 144) = ṁ²/(Cv² ρ 62.375 4.964e-6)
        Return Math.Sqrt(2 * 32.174 * 144 * A ^ 2 / (K * 62.375 * 0.0000049640285601))
    End Function

    ''' <summary>The density at a junction's pipe (PipeNum: the pipe's place at the junction).</summary>
    Public Function GetRhoAtJct(jct As Integer, PipeNum As Integer) As Double
        Dim P = JctObj(jct).PipeIndex(Math.Max(1, PipeNum))
        Return If(P > 0, PipeObj(P).rho, JctObj(jct).rho)
    End Function

    ''' <summary>The mean density of the junction's pipes.</summary>
    Public Function AvgRhoAtJct(jct As Integer) As Double
        Dim N = JctObj(jct).NumberOfPipes
        If N = 0 Then Return JctObj(jct).rho
        Dim Sum As Double
        For i As Integer = 1 To N
            Sum += PipeObj(JctObj(jct).PipeIndex(i)).rho
        Next
        Return Sum / N
    End Function

    ''' <summary>Head (ft) per psi of a pipe's liquid under gravity Gravity.</summary>
    Public Function PToH(Pipe As Integer, Gravity As Double) As Double
        Return 32.174 * 144 / (PipeObj(Pipe).rho * Gravity)
    End Function

    ''' <summary>Whether the fluid (by index) has a vapour pressure to cavitate at.</summary>
    Public Function VaporDataExists(FluidIndex As Integer) As Boolean
        Return SystemData IsNot Nothing AndAlso SystemData.VaporPressure > 0
    End Function

    Public Function IsSettlingSlurryMode() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The value that marks a result of a special output group as no number (not applicable, no
    ''' solution): far below any real value, each later group below the one before, so that a
    ''' result above group 0's flag is a real one.
    ''' </summary>
    Public Function GetSpecialOutputFlags(Group As Integer, Transient As Boolean) As Double
        Return -1.0E+29 * (1 + Group)
    End Function

    ''' <summary>The unit the user chose to show a unit class in (the preferred one, else the given).</summary>
    Public Function GetCustomDisplayUnit(UnitClass As Integer, Units As String) As String
        Return Units
    End Function

    ''' <summary>The text of a solver error code.</summary>
    Public Function GetErrorMessage(ErrorCode As SolveMod.SolverErrorEnum) As String
        Select Case ErrorCode
            Case SolveMod.SolverErrorEnum.NO_ERRORS : Return ""
            Case SolveMod.SolverErrorEnum.CANCEL_SOLVER, SolveMod.SolverErrorEnum.CANCEL_SOLVER_KEEP_OUTPUT : Return "The run was cancelled."
            Case SolveMod.SolverErrorEnum.TRANSIENT_INPUT_ERROR : Return "The transient input is not valid."
            Case SolveMod.SolverErrorEnum.ARTIFICIAL_TRANSIENT_ERROR : Return "The steady state holds an artificial transient."
            Case SolveMod.SolverErrorEnum.INTERIOR_FLOW_ERROR : Return "A pipe section's flow could not be solved."
            Case SolveMod.SolverErrorEnum.INFINITE_PIPE_ERROR : Return "An infinite pipe junction is not valid."
            Case Else
                Return "Transient solver error: " & [Enum].GetName(GetType(SolveMod.SolverErrorEnum), ErrorCode)?.Replace("_", " ").ToLowerInvariant & "."
        End Select
    End Function

    ' Events

    ''' <summary>Whether any junction has events to wait for.</summary>
    Public Function CheckEventsExist() As Boolean
        For j As Integer = 1 To MaxJctIndex
            If JctObj(j).JctHasEvents Then Return True
        Next
        Return False
    End Function

    ''' <summary>Starts each junction's next event whose condition is met at CurrentTime.</summary>
    Public Sub UpdateEvents(CurrentTime As Single)
        For j As Integer = 1 To MaxJctIndex
            With JctObj(j)
                If .JctHasEvents AndAlso .EventParameter IsNot Nothing AndAlso .TransEventFlag < .EventParameter.Length Then
                    SolverTransient_Mod.StartNewEvents(j, .TransEventFlag + 1, CurrentTime)
                End If
            End With
        Next
    End Sub

    ''' <summary>The time before CurrentTime at which the event started (0: it starts now).</summary>
    Public Function GetEventStartTime(jct As Integer, EventIndex As Integer) As Single
        Return 0
    End Function

    ''' <summary>
    ''' Whether a simple event's condition holds at CurrentTime: its parameter (0 time, 1 pressure at
    ''' the first object's pipe and station) compared by its operator with its value.
    ''' </summary>
    Public Function CheckNewSimpleEvent(jct As Integer, Evt As TransientEvent, CurrentTime As Single) As Boolean
        Dim Value As Double
        Select Case Evt.EventParameter
            Case 0 : Value = CurrentTime
            Case 1
                If Evt.EventFirstObjectIndex <= 0 Then Return False
                Value = PipeObj(Evt.EventFirstObjectIndex).PStagSecNew(Evt.EventFirstLocation)
            Case Else : Return False
        End Select
        Select Case Evt.EventOperator
            Case Block.Event.OperatorEnum.greaterThan : Return Value > Evt.EventValueSolver
            Case Block.Event.OperatorEnum.lessThan : Return Value < Evt.EventValueSolver
            Case Block.Event.OperatorEnum.lessOrEqualTo : Return Value <= Evt.EventValueSolver
            Case Block.Event.OperatorEnum.equalTo : Return Value = Evt.EventValueSolver
            Case Else : Return Value >= Evt.EventValueSolver
        End Select
    End Function

    ''' <summary>The checks of the model that warn of a long run: none applies here.</summary>
    Public Function CheckModelForCommonSourcesOfLongRuntime() As ExcessiveRunTimeChecks
        Return New ExcessiveRunTimeChecks
    End Function

    ' Checkpoint debugging (the module dumps compared before and after a checkpoint)
    Public DbgAfterCheckpoint As Dictionary(Of String, DevExpress.XtraRichEdit.Utils.SortedList(Of Tuple(Of String, Object)))
    Public DbgPriorToCheckpoint As Dictionary(Of String, DevExpress.XtraRichEdit.Utils.SortedList(Of Tuple(Of String, Object)))
    Public DbgIsSimpleTypeCache As New Dictionary(Of Type, Boolean)

    ''' <summary>The fields of an object, by name, with their values.</summary>
    Public Function DbgGetFieldDictionary(Obj As Object, Expanded As HashSet(Of Object), Depth As Integer) As DevExpress.XtraRichEdit.Utils.SortedList(Of Tuple(Of String, Object))
        Dim List As New DevExpress.XtraRichEdit.Utils.SortedList(Of Tuple(Of String, Object))(Comparer(Of Tuple(Of String, Object)).Create(Function(a, b) String.CompareOrdinal(a.Item1, b.Item1)))
        If Obj Is Nothing Then Return List
        For Each F As Reflection.FieldInfo In Obj.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
            List.Add(Tuple.Create(F.Name, F.GetValue(Obj)))
        Next
        Return List
    End Function

    ''' <summary>The static fields of a module (by name) with their values.</summary>
    Public Function DbgGetModuleFieldDictionary(ModuleName As String) As DevExpress.XtraRichEdit.Utils.SortedList(Of Tuple(Of String, Object))
        Dim List As New DevExpress.XtraRichEdit.Utils.SortedList(Of Tuple(Of String, Object))(Comparer(Of Tuple(Of String, Object)).Create(Function(a, b) String.CompareOrdinal(a.Item1, b.Item1)))
        Dim T = GetType(GlobalDeclarations).Assembly.GetType("CodeBase." & ModuleName)
        If T Is Nothing Then Return List
        For Each F As Reflection.FieldInfo In T.GetFields(Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
            List.Add(Tuple.Create(F.Name, F.GetValue(Nothing)))
        Next
        Return List
    End Function

End Module

''' <summary>A simple event: a parameter compared with a value.</summary>
Public Class TransientEvent
    Public EventParameter As Integer
    Public EventOperator As Integer
    Public EventValueSolver As Double
    Public EventExpression As String
    Public EventFirstObjectIndex As Integer, EventFirstLocation As Integer
    Public EventSecondObjectIndex As Integer, EventSecondLocation As Integer

    Public Sub New(Parameter As Integer, EventOperator As Integer, Value As Single, Expression As String, FirstObject As Integer, FirstLocation As Integer, SecondObject As Integer, SecondLocation As Integer)
        EventParameter = Parameter
        Me.EventOperator = EventOperator
        EventValueSolver = Value
        EventExpression = Expression
        EventFirstObjectIndex = FirstObject : EventFirstLocation = FirstLocation
        EventSecondObjectIndex = SecondObject : EventSecondLocation = SecondLocation
    End Sub
End Class

''' <summary>The event blocks' comparison operators.</summary>
Public Class Block
    Public Class [Event]
        Public Enum OperatorEnum
            greaterOrEqualTo = 0
            greaterThan = 1
            lessOrEqualTo = 2
            lessThan = 3
            equalTo = 4
            modulus = 5
        End Enum
    End Class
End Class

''' <summary>The pump transient models as the event messages name them.</summary>
Public Class PumpModel
    Public Const pmIDEAL As Integer = 0
    Public Const pmCoupled As Integer = 1
    Public Const pmCoupledSPEED As Integer = 2
    Public Const pmStarting As Integer = 4
    Public Const pmStopping As Integer = 5
    Public Const pmSTARTSTOP As Integer = 6
End Class

''' <summary>Estimates the run's remaining time from the steps done so far.</summary>
Public Class TimeRemainingEstimator
    Private ReadOnly TotalSteps As Integer
    Private ReadOnly MinSeconds As Double, UpdateSeconds As Double
    Private ReadOnly Watch As New Stopwatch
    Private LastUpdate As Double
    Private FirstRate As Double
    Public EstimateIsReady As Boolean
    Public EstimatedTotalSeconds As Double
    Public CurrentOverInitialRate As Double = 1
    Public EstimatedTimeRemainingFormatted As String = ""

    Public Sub New(TotalSteps As Integer, MinSeconds As Double, Reserved As Double, UpdateSeconds As Double)
        Me.TotalSteps = Math.Max(1, TotalSteps)
        Me.MinSeconds = MinSeconds
        Me.UpdateSeconds = UpdateSeconds
    End Sub

    Public Sub RestartTimers()
        Watch.Restart()
        LastUpdate = 0
    End Sub

    Public Sub PauseTimers()
        Watch.Stop()
    End Sub

    Public Sub ResumeTimers()
        Watch.Start()
    End Sub

    ''' <summary>Works out a new estimate when enough time has passed; True when it did.</summary>
    Public Function PeriodicUpdate(StepsDone As Integer) As Boolean
        Dim T = Watch.Elapsed.TotalSeconds
        If T < MinSeconds OrElse T - LastUpdate < UpdateSeconds OrElse StepsDone <= 0 Then Return False
        LastUpdate = T
        Dim Rate = StepsDone / T
        If FirstRate = 0 Then FirstRate = Rate
        CurrentOverInitialRate = Rate / FirstRate
        EstimatedTotalSeconds = TotalSteps / Rate
        EstimatedTimeRemainingFormatted = TimeElapsedDisplay(Math.Max(0, EstimatedTotalSeconds - T))
        EstimateIsReady = True
        Return True
    End Function
End Class

''' <summary>A dialog that lists information (checks of the model) with a header and OK/Cancel.</summary>
Partial Public Class General_Info_Form
    Inherits Form

    Public ReadOnly LBL_Header As New Label With {.Dock = DockStyle.Top, .Height = 40}
    Public ReadOnly LBL_Question As New Label With {.Dock = DockStyle.Bottom, .Height = 24}
    Public ReadOnly LST_Info As New ListBox With {.Dock = DockStyle.Fill}
    Public HelpTopic As HelpSource.HelpEnum
    Private ReadOnly Buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
    Private ReadOnly BTN_Cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
    Private ReadOnly BTN_OK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}

    Public Sub New()
        Size = New Size(520, 360)
        StartPosition = FormStartPosition.CenterParent
        Buttons.Controls.AddRange({BTN_Cancel, BTN_OK})
        Controls.AddRange({LST_Info, LBL_Question, Buttons, LBL_Header})
        AcceptButton = BTN_OK
        CancelButton = BTN_Cancel
    End Sub

    ''' <summary>Sets the form up to show: with OKCancel both buttons, else OK only.</summary>
    Public Sub ShowData(Reserved1 As Integer, Reserved2 As Integer, OKOnly As Boolean)
        BTN_Cancel.Visible = Not OKOnly
    End Sub

    Public Sub ShowOKCancel()
        BTN_Cancel.Visible = True
    End Sub

    ''' <summary>Writes the form's header and list to the batch log.</summary>
    Public Sub PrintFormToBatchLog(WithHeader As Boolean)
        If WithHeader Then AddStringToBatchErrorArray(Text & ": " & LBL_Header.Text)
        For Each Item As Object In LST_Info.Items
            AddStringToBatchErrorArray("   " & Item.ToString)
        Next
    End Sub
End Class

Partial Public Class Language
    ''' <summary>The text in the program's language (English: the text itself, with {0}... filled from Args).</summary>
    Public Function GetLangString(Group As LangGroupEnum, Text As String, ParamArray Args() As String) As String
        If Args Is Nothing OrElse Args.All(Function(a) String.IsNullOrEmpty(a)) Then Return Text
        ' The texts mark their places xxxx, yyyy, zzzz in order (or {0}, {1}...).
        Dim Marks = {"xxxx", "yyyy", "zzzz"}
        If Text.Contains(Marks(0)) Then
            For i = 0 To Math.Min(Args.Length, Marks.Length) - 1
                Text = Text.Replace(Marks(i), Args(i))
            Next
            Return Text
        End If
        Try
            Return String.Format(Text, Args)
        Catch ex As FormatException
            Return Text
        End Try
    End Function
End Class

Partial Public Module CommonStrings
    ''' <summary>" (text)".</summary>
    Public Function AddParen(Text As String, Optional LeadingSpace As Boolean = True) As String
        Return If(LeadingSpace, " ", "") & "(" & Text & ")"
    End Function

    ''' <summary>The text on one line.</summary>
    Public Function RemoveNotesCRLF(Text As String) As String
        Return If(Text, "").Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")
    End Function
End Module

Partial Public Module CommonControls
    ''' <summary>Adds lines to a list box.</summary>
    Public Sub AddStringArrayToListBox(List As ListBox, Items As Object, Clear As Boolean)
        If Clear Then List.Items.Clear()
        If TypeOf Items Is String Then
            List.Items.Add(Items)
        Else
            For Each Item As Object In CType(Items, IEnumerable)
                List.Items.Add(Item)
            Next
        End If
    End Sub
End Module

Partial Public Module CommonFiles
    ''' <summary>Writes an exception (or the current error) to the program's log.</summary>
    Public Sub WriteLog(Optional ex As Exception = Nothing)
        Try
            If ex IsNot Nothing Then My.Application.Log.WriteException(ex) Else My.Application.Log.WriteEntry(Err.Description)
        Catch
        End Try
    End Sub
End Module
