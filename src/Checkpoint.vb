Imports System.IO
Imports System.Globalization
Imports System.Reflection

''' <summary>
''' The state of a transient run at one step, so that a later run continues from it: the step and
''' time (AnalysisData), and every value of the pipes, the junctions (with their sub-objects) and
''' the solver modules' fields, kept as "path=value" lines. WriteCheckpointFile writes it beside
''' the project (ProjectName_step N.chk); ReadCheckpointFile reads one back, and Load puts its
''' values back into the model.
''' </summary>
Public Class Checkpoint

    ''' <summary>Where in the run the checkpoint was taken.</summary>
    Public Class AnalysisDataType
        Public CurrentStep As Long
        Public CurrentTime As Single
    End Class

    ''' <summary>A gas bubble's state (filled by GasBubble.BuildCheckpoint).</summary>
    Public Class CheckpointGasBubble
        Public mvarBubbleID As Integer
        Public mvarGasMolecularWeight As Double
        Public mvarGasIsentropicExpansionFactor As Double
        Public mvarGasCompressionExpansionPolytropicIndex As Double
        Public mvarGasSpecificGasConstant As Double
        Public mvarGasCriticalPressureRatio As Double
        Public mvarGasPressurePSIA As Double
        Public mvarGasDensityLBM_FT3 As Double
        Public mvarGasTemperatureDEGR As Double
        Public mvarGasSegmentList As List(Of CheckpointGasSegment)
        Public mvarDrainedJunctionsList As List(Of Integer)
        Public mvarSplitBubbleGasSegmentLists As List(Of List(Of CheckpointGasSegment))
    End Class

    ''' <summary>A gas segment's state.</summary>
    Public Class CheckpointGasSegment
        Public mvarGasSegmentID As Integer
        Public mvarPipeIndex As Integer
        Public mvarUpstreamConnectedToJunction As Boolean
        Public mvarUpstreamJctIndex As Integer
        Public mvarDownstreamConnectedToJunction As Boolean
        Public mvarDownstreamJctIndex As Integer
        Public mvarUpstreamGasInterface As CheckpointGasInterface
        Public mvarDownstreamGasInterface As CheckpointGasInterface
    End Class

    ''' <summary>A gas-liquid interface's state.</summary>
    Public Class CheckpointGasInterface
        Public mvarLiquidUpstream As Boolean
        Public mvarPreviousVelocityFPS As Double
        Public mvarStationNumber As Integer
        Public mvarLocationFeet As Double
    End Class

    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private Const MaxDepth As Integer = 4
    Private Shared ReadOnly SolverModules As String() = {"CodeBase.SolverTransient_Mod", "CodeBase.SolveMod"}

    Public AnalysisData As New AnalysisDataType
    ''' <summary>The values kept, by path (P1.mvarPStagSecNew, J2.JValve.LastCv, M.SolverTransient_Mod.DeltaTime...).</summary>
    Public ReadOnly Values As New Dictionary(Of String, String)
    ''' <summary>When a cached checkpoint is written (Always, or OnError: only if the run ends on an error).</summary>
    Public WriteWhen As CheckpointDiagFreq = CheckpointDiagFreq.Always

    ''' <summary>Takes the model's state at the solver's current step.</summary>
    Public Sub Generate()
        AnalysisData.CurrentStep = CLng(TransientOutputFile.SolverModuleValue("CurrentStep", 0L))
        AnalysisData.CurrentTime = CSng(TransientOutputFile.SolverModuleValue("CurrentTime", 0.0F))
        Values.Clear()
        Dim Seen As New HashSet(Of Object)(ReferenceEqualityComparer.Instance)
        For i = 1 To MaxPipeIndex
            Capture("P" & i, PipeObj(i), 0, Seen)
        Next
        For j = 1 To MaxJctIndex
            Capture("J" & j, JctObj(j), 0, Seen)
        Next
        For Each ModuleName In SolverModules
            Dim ModuleType = GetType(Checkpoint).Assembly.GetType(ModuleName)
            If ModuleType Is Nothing Then Continue For
            For Each Field In ModuleType.GetFields(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
                If Field.IsLiteral OrElse Field.IsInitOnly Then Continue For
                Dim Text = ValueText(Field.FieldType, Field.GetValue(Nothing))
                If Text IsNot Nothing Then Values("M." & ModuleType.Name & "." & Field.Name) = Text
            Next
        Next
    End Sub

    ''' <summary>Puts the kept values back into the model and the solver modules.</summary>
    Public Sub Load()
        For i = 1 To MaxPipeIndex
            Restore("P" & i, PipeObj(i), 0)
        Next
        For j = 1 To MaxJctIndex
            Restore("J" & j, JctObj(j), 0)
        Next
        For Each ModuleName In SolverModules
            Dim ModuleType = GetType(Checkpoint).Assembly.GetType(ModuleName)
            If ModuleType Is Nothing Then Continue For
            For Each Field In ModuleType.GetFields(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
                Dim Text As String = Nothing
                If Field.IsLiteral OrElse Field.IsInitOnly OrElse Not Values.TryGetValue("M." & ModuleType.Name & "." & Field.Name, Text) Then Continue For
                Field.SetValue(Nothing, ParseValue(Field.FieldType, Text))
            Next
        Next
    End Sub

    ''' <summary>The checkpoint file of a step, beside the project.</summary>
    Public Shared Function CheckpointFileName(StepNumber As Long) As String
        Return Path.Combine(If(ProjectDir = "", CurDir(), ProjectDir), $"{If(ProjectName = "", "Untitled", ProjectName)}_step {StepNumber}.chk")
    End Function

    ''' <summary>Writes a checkpoint to its file.</summary>
    Public Shared Sub WriteCheckpointFile(NewCheckpoint As Checkpoint)
        Dim Lines As New List(Of String) From {
            "STEP=" & NewCheckpoint.AnalysisData.CurrentStep.ToString(Inv),
            "TIME=" & NewCheckpoint.AnalysisData.CurrentTime.ToString("R", Inv)}
        Lines.AddRange(NewCheckpoint.Values.Select(Function(kv) kv.Key & "=" & kv.Value))
        File.WriteAllLines(CheckpointFileName(NewCheckpoint.AnalysisData.CurrentStep), Lines)
    End Sub

    ''' <summary>Reads a checkpoint file.</summary>
    Public Shared Function ReadCheckpointFile(FileName As String) As Checkpoint
        Dim Read As New Checkpoint
        For Each Line In File.ReadAllLines(FileName)
            Dim At = Line.IndexOf("="c)
            If At < 0 Then Continue For
            Dim Key = Line.Substring(0, At), Value = Line.Substring(At + 1)
            Select Case Key
                Case "STEP" : Read.AnalysisData.CurrentStep = Long.Parse(Value, Inv)
                Case "TIME" : Read.AnalysisData.CurrentTime = Single.Parse(Value, Inv)
                Case Else : Read.Values(Key) = Value
            End Select
        Next
        Return Read
    End Function

    ''' <summary>Copies a list into a new one.</summary>
    Public Shared Sub CopyList(Of T)(Source As List(Of T), ByRef Destination As List(Of T))
        Destination = If(Source Is Nothing, New List(Of T), New List(Of T)(Source))
    End Sub

    Private Sub Capture(Prefix As String, Obj As Object, Depth As Integer, Seen As HashSet(Of Object))
        If Obj Is Nothing OrElse Depth > MaxDepth OrElse Not Seen.Add(Obj) Then Return
        For Each Field In InstanceFields(Obj.GetType)
            Dim Value = Field.GetValue(Obj)
            Dim Text = ValueText(Field.FieldType, Value)
            If Text IsNot Nothing Then
                Values(Prefix & "." & Field.Name) = Text
            ElseIf IsModelClass(Field.FieldType) Then
                Capture(Prefix & "." & Field.Name, Value, Depth + 1, Seen)
            ElseIf Field.FieldType.IsArray AndAlso Value IsNot Nothing AndAlso IsModelClass(Field.FieldType.GetElementType) Then
                Dim Items = CType(Value, Array)
                For k = 0 To Items.Length - 1
                    Capture($"{Prefix}.{Field.Name}[{k}]", Items.GetValue(k), Depth + 1, Seen)
                Next
            End If
        Next
    End Sub

    Private Sub Restore(Prefix As String, Obj As Object, Depth As Integer)
        If Obj Is Nothing OrElse Depth > MaxDepth Then Return
        For Each Field In InstanceFields(Obj.GetType)
            Dim Text As String = Nothing
            If Values.TryGetValue(Prefix & "." & Field.Name, Text) Then
                Field.SetValue(Obj, ParseValue(Field.FieldType, Text))
            ElseIf IsModelClass(Field.FieldType) Then
                Restore(Prefix & "." & Field.Name, Field.GetValue(Obj), Depth + 1)
            ElseIf Field.FieldType.IsArray AndAlso IsModelClass(Field.FieldType.GetElementType) AndAlso Field.GetValue(Obj) IsNot Nothing Then
                Dim Items = CType(Field.GetValue(Obj), Array)
                For k = 0 To Items.Length - 1
                    Restore($"{Prefix}.{Field.Name}[{k}]", Items.GetValue(k), Depth + 1)
                Next
            End If
        Next
    End Sub

    Private Shared Function InstanceFields(T As Type) As IEnumerable(Of FieldInfo)
        Dim Fields As New List(Of FieldInfo)
        Do While T IsNot Nothing AndAlso T IsNot GetType(Object)
            Fields.AddRange(T.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly).Where(Function(f) Not f.IsInitOnly))
            T = T.BaseType
        Loop
        Return Fields
    End Function

    ''' <summary>A class of the program's own (not a form or control), whose values are kept field by field.</summary>
    Private Shared Function IsModelClass(T As Type) As Boolean
        Return T.IsClass AndAlso T.Assembly Is GetType(Checkpoint).Assembly AndAlso Not GetType(Control).IsAssignableFrom(T) AndAlso Not GetType([Delegate]).IsAssignableFrom(T)
    End Function

    Private Shared Function IsSimple(T As Type) As Boolean
        Return T.IsPrimitive OrElse T.IsEnum OrElse T Is GetType(String) OrElse T Is GetType(Decimal)
    End Function

    ''' <summary>The text of a simple value or a one-dimensional array of them; Nothing for other kinds.</summary>
    Private Shared Function ValueText(T As Type, Value As Object) As String
        If IsSimple(T) Then Return One(Value)
        If T.IsArray AndAlso T.GetArrayRank = 1 AndAlso IsSimple(T.GetElementType) Then
            If Value Is Nothing Then Return "~"
            Dim Items = CType(Value, Array)
            Return "[" & Items.GetLowerBound(0) & "]" & String.Join("|", Items.Cast(Of Object).Select(Function(v) One(v)))
        End If
        Return Nothing
    End Function

    Private Shared Function One(Value As Object) As String
        If Value Is Nothing Then Return "~"
        If TypeOf Value Is Double Then Return CDbl(Value).ToString("R", Inv)
        If TypeOf Value Is Single Then Return CSng(Value).ToString("R", Inv)
        If TypeOf Value Is String Then Return "'" & Uri.EscapeDataString(CStr(Value))
        If TypeOf Value Is [Enum] Then Return Convert.ToInt64(Value).ToString(Inv)
        Return Convert.ToString(Value, Inv)
    End Function

    Private Shared Function ParseValue(T As Type, Text As String) As Object
        If T.IsArray Then
            If Text = "~" Then Return Nothing
            Dim Close = Text.IndexOf("]"c)
            Dim Body = Text.Substring(Close + 1)
            Dim Parts = If(Body = "", New String() {}, Body.Split("|"c))
            Dim Items = Array.CreateInstance(T.GetElementType, Parts.Length)
            For k = 0 To Parts.Length - 1
                Items.SetValue(ParseOne(T.GetElementType, Parts(k)), k)
            Next
            Return Items
        End If
        Return ParseOne(T, Text)
    End Function

    Private Shared Function ParseOne(T As Type, Text As String) As Object
        If Text = "~" Then Return Nothing
        If T Is GetType(String) Then Return Uri.UnescapeDataString(Text.Substring(1))
        If T.IsEnum Then Return [Enum].ToObject(T, Long.Parse(Text, Inv))
        Return Convert.ChangeType(Text, T, Inv)
    End Function

    ''' <summary>Compares objects by reference, so each is kept once.</summary>
    Private Class ReferenceEqualityComparer
        Implements IEqualityComparer(Of Object)
        Public Shared ReadOnly Instance As New ReferenceEqualityComparer
        Public Overloads Function Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
            Return x Is y
        End Function
        Public Overloads Function GetHashCode(obj As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
            Return Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj)
        End Function
    End Class

End Class

''' <summary>The run's checkpoint caches: checkpoints taken during the run and written at its end.</summary>
Public Module Checkpoint_Mod

    ''' <summary>Takes a checkpoint at the current step and keeps it to write at the end of the run.</summary>
    Public Sub AddCheckpointToCache(WriteWhen As CheckpointDiagFreq)
        If CheckpointDisable Then Return
        Dim NewCheckpoint As New Checkpoint With {.WriteWhen = WriteWhen}
        NewCheckpoint.Generate()
        If Not CheckpointStepsCached.Add(CInt(NewCheckpoint.AnalysisData.CurrentStep)) Then Return
        CheckpointCache.Add(NewCheckpoint)
    End Sub

    ''' <summary>Keeps a checkpoint of the current step among those of the last steps.</summary>
    Public Sub AddCheckpointToFinalStepsCache(WriteWhen As CheckpointDiagFreq)
        If CheckpointDisable Then Return
        Dim NewCheckpoint As New Checkpoint With {.WriteWhen = WriteWhen}
        NewCheckpoint.Generate()
        CheckpointFinalStepsCache.Enqueue(NewCheckpoint)
        Do While CheckpointFinalStepsCache.Count > CheckpointFinalStepsCount
            CheckpointFinalStepsCache.Dequeue()
        Loop
    End Sub

    ''' <summary>
    ''' Writes the cached checkpoints: those marked Always, and those marked OnError when the run
    ''' ended on an error.
    ''' </summary>
    Public Sub WriteCachedCheckpoints()
        Dim SolverError = TransientOutputFile.SolverModuleValue("TransientSolverError", Nothing)
        If SolverError Is Nothing Then
            Dim SolveModType = GetType(Checkpoint).Assembly.GetType("CodeBase.SolveMod")
            SolverError = SolveModType?.GetField("TransientSolverError", BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)?.GetValue(Nothing)
        End If
        Dim EndedOnError As Boolean = SolverError IsNot Nothing AndAlso Convert.ToInt64(SolverError) <> 0 AndAlso SolverError.ToString <> "NO_ERRORS"
        For Each Kept In CheckpointCache.Concat(CheckpointFinalStepsCache)
            If Kept.WriteWhen = CheckpointDiagFreq.Always OrElse (Kept.WriteWhen = CheckpointDiagFreq.OnError AndAlso EndedOnError) Then
                Checkpoint.WriteCheckpointFile(Kept)
            End If
        Next
        CheckpointCache.Clear()
        CheckpointFinalStepsCache.Clear()
        CheckpointStepsCached.Clear()
    End Sub

    ''' <summary>Sets the next run to continue from a checkpoint file, up to a stop time.</summary>
    Public Sub ContinueFromCheckpoint(FileName As String, StopTimeSeconds As Single, AppendToOutput As Boolean)
        GlobalDeclarations.Checkpoint = Checkpoint.ReadCheckpointFile(FileName)
        CheckpointIsActive = True
        CheckpointStopTimeSeconds = StopTimeSeconds
        CheckpointAppendMode = AppendToOutput
    End Sub

End Module
