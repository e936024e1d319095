Imports System.IO
Imports System.Globalization

''' <summary>
''' The transient run's output file beside the project (ProjectDir\ProjectName.out): plain text,
''' tab separated. Its header names the pipes (with their station counts), the junctions and
''' every column; then one STEP row per output step: the time, for each pipe and station the
''' stagnation and static pressure (psia) and the up- and downstream mass flows (lbm/s), and for
''' each junction its pressure, net mass flow in, surge tank level (ft), air valve gas volume
''' (ft³) and weir upstream liquid height (ft). A BUBBLES row after a step holds the gas bubbles
''' of that step, a FORCES row each force set's ID and the pressure, momentum and friction parts of
''' its force (lbf). WriteWHSummaryOutput adds the maximum and minimum at each station,
''' WriteForceSetInfo each force set's largest and smallest force. The Get...
''' members read the file back (record index 0 = the first step written).
''' </summary>
Partial Public Class TransientOutputFile

    Private Const PipeColumns As Integer = 4
    Private Const JctColumns As Integer = 5
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    Private Writer As StreamWriter
    Private HeaderWritten As Boolean
    Private Loaded As Boolean

    ' What was read back: layout and records
    Private ReadOnly PipeStart As New Dictionary(Of Integer, Integer)
    Private ReadOnly PipeStations As New Dictionary(Of Integer, Integer)
    Private ReadOnly JctStart As New Dictionary(Of Integer, Integer)
    Private ReadOnly Times As New List(Of Double)
    Private ReadOnly Rows As New List(Of Double())
    Private ReadOnly Bubbles As New Dictionary(Of Integer, List(Of String()))
    ' Each record's force sets: ID to the pressure, momentum and friction parts (lbf)
    Private ReadOnly Forces As New Dictionary(Of Integer, Dictionary(Of Integer, Double()))

    ''' <summary>The file's full name: beside the project, named after it.</summary>
    Public ReadOnly Property FileName As String
        Get
            Return Path.Combine(If(ProjectDir = "", CurDir(), ProjectDir), If(ProjectName = "", "Untitled", ProjectName) & ".out")
        End Get
    End Property

    ''' <summary>True while the file is open, for writing or for reading back.</summary>
    Public ReadOnly Property FileIsOpen As Boolean
        Get
            Return Writer IsNot Nothing OrElse Loaded
        End Get
    End Property

    ''' <summary>The number of output steps in the file.</summary>
    Public ReadOnly Property RecordCount As Integer
        Get
            EnsureLoaded()
            Return Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' Opens the file. NewFile starts it afresh for a run (its header follows with the first step);
    ''' otherwise the file is opened to read it back, and FileIsOpen stays False when it is not there.
    ''' </summary>
    Public Sub OpenFile(NewFile As Boolean, Optional Reserved As Integer = -1, Optional ReadOnlyAccess As Boolean = False, Optional Silent As Boolean = False)
        If NewFile Then
            CloseFile(False)
            Writer = New StreamWriter(FileName, False)
            HeaderWritten = False
            ClearLoaded()
        ElseIf Writer Is Nothing AndAlso Not Loaded Then
            If File.Exists(FileName) Then Load()
        End If
    End Sub

    ''' <summary>Closes the file. The records read back are dropped.</summary>
    Public Sub CloseFile(Optional KeepForReading As Boolean = False)
        If Writer IsNot Nothing Then
            Writer.Close()
            Writer = Nothing
        End If
        ClearLoaded()
    End Sub

    ''' <summary>Closes the file and deletes it (a run that was refused or cancelled).</summary>
    Public Sub CloseAndDeleteFile()
        CloseFile(False)
        If File.Exists(FileName) Then File.Delete(FileName)
    End Sub

    ''' <summary>
    ''' Writes the model's values at the current step as one record. The time is the solver's
    ''' current time unless given.
    ''' </summary>
    Public Sub WriteTransWHOutput(Optional Time As Double = Double.NaN)
        If Double.IsNaN(Time) Then Time = CDbl(SolverModuleValue("CurrentTime", 0.0))
        If Writer Is Nothing Then
            Writer = New StreamWriter(FileName, File.Exists(FileName) AndAlso Loaded)
            If Not Loaded Then HeaderWritten = False
        End If
        ClearLoaded()
        If Not HeaderWritten Then WriteHeader()
        Dim Line As New Text.StringBuilder("STEP" & vbTab & Num(Time))
        For i = 1 To MaxPipeIndex
            With PipeObj(i)
                For s = 0 To .NSections
                    Dim FlowUp As Double = .FlowUpSecNew(s), FlowDn As Double = .FlowDnSecNew(s)
                    Dim Flow As Double = (FlowUp + FlowDn) / 2
                    Line.Append(vbTab).Append(Num(.PStagSecNew(s))).Append(vbTab).Append(Num(.PStagSecNew(s) - .AP * Flow * Flow))
                    Line.Append(vbTab).Append(Num(FlowUp)).Append(vbTab).Append(Num(FlowDn))
                Next
            End With
        Next
        For j = 1 To MaxJctIndex
            With JctObj(j)
                Line.Append(vbTab).Append(Num(.TransientJctPressure)).Append(vbTab).Append(Num(.TransientJctNetFlow))
                ' The level: a surge tank's, or a tank's height above its bottom (an infinite
                ' tank's surface elevation), as ChkTankEmptyAndPipeElev reads it.
                Dim Level = If(.JctType <> junctionEnum.Tank, SubObjectValue(JctObj(j), "JSurgeTank", "LiquidHeightFt"),
                               If(.JTank.TankType = tankBaseTypeEnum.InfiniteTank, .JTank.LiquidElevationFt, .JTank.LiquidHeightFt)(LiqLevelEnum.LiqLevelHydro))
                Line.Append(vbTab).Append(Num(Level))
                Line.Append(vbTab).Append(Num(SubObjectValue(JctObj(j), "JAirValve", "GasVolume")))
                Line.Append(vbTab).Append(Num(SubObjectValue(JctObj(j), "JWeir", "LiquidUpHeightFt")))
            End With
        Next
        Writer.WriteLine(Line.ToString)
        WriteBubbles(Time)
        WriteForces(Time)
    End Sub

    ''' <summary>Writes each force set's force parts at the step the solver holds, when the model has force sets.</summary>
    Private Sub WriteForces(Time As Double)
        If ForceSetManager.Count = 0 Then Return
        Dim Line As New Text.StringBuilder("FORCES" & vbTab & Num(Time))
        For i = 1 To ForceSetManager.Count
            With ForceSetManager(i)
                Line.Append(vbTab).Append(.ID).Append(" "c).Append(Num(.PressureForce)).Append(" "c).Append(Num(.MomentumForce)).Append(" "c).Append(Num(.FrictionForce))
            End With
        Next
        Writer.WriteLine(Line.ToString)
    End Sub

    Private Sub WriteHeader()
        Writer.WriteLine("TRANSIENT OUTPUT" & vbTab & ProjectName)
        Dim Pipes As New List(Of String), Jcts As New List(Of String), Columns As New List(Of String) From {"Time (s)"}
        For i = 1 To MaxPipeIndex
            With PipeObj(i)
                Pipes.Add(.Number & ":" & .NSections)
                For s = 0 To .NSections
                    Dim Station = $"P{ .Number} S{s} "
                    Columns.AddRange({Station & "PStag (psia)", Station & "PStatic (psia)", Station & "FlowUp (lbm/s)", Station & "FlowDn (lbm/s)"})
                Next
            End With
        Next
        For j = 1 To MaxJctIndex
            Dim Jct = $"J{JctObj(j).Number} "
            Jcts.Add(CStr(JctObj(j).Number))
            Columns.AddRange({Jct & "P (psia)", Jct & "MassIn (lbm/s)", Jct & "Level (ft)", Jct & "AirValveGasVolume (ft3)", Jct & "WeirUpHeight (ft)"})
        Next
        Writer.WriteLine("PIPES" & vbTab & String.Join(vbTab, Pipes))
        Writer.WriteLine("JUNCTIONS" & vbTab & String.Join(vbTab, Jcts))
        Writer.WriteLine("COLUMNS" & vbTab & String.Join(vbTab, Columns))
        HeaderWritten = True
    End Sub

    ''' <summary>Writes the gas bubbles of the step the solver holds, when it has any.</summary>
    Private Sub WriteBubbles(Time As Double)
        Dim Count As Integer = CInt(SolverModuleCall("GetNumGasBubbles", Nothing, 0))
        If Count <= 0 Then Return
        Dim Line As New Text.StringBuilder("BUBBLES" & vbTab & Num(Time) & vbTab & Count)
        For b = 0 To Count - 1
            Dim Args As Object() = {b, 0, 0, Nothing}
            SolverModuleCall("GetBubbleInfoForOutFile", Args, Nothing)
            Dim Info = CType(Args(3), List(Of Single))
            Line.Append(vbTab).Append(Args(1)).Append(" "c).Append(Args(2))
            For Each v In Info
                Line.Append(" "c).Append(Num(v))
            Next
        Next
        Writer.WriteLine(Line.ToString)
    End Sub

    ''' <summary>Adds the maximum and minimum over the run at each pipe station.</summary>
    Public Sub WriteWHSummaryOutput()
        If Writer Is Nothing Then Return
        Writer.Flush()
        EnsureLoadedFromDisk()
        Writer.WriteLine("SUMMARY" & vbTab & "Pipe" & vbTab & "Station" & vbTab & "Max PStag (psia)" & vbTab & "Min PStag (psia)" & vbTab &
                         "Max PStatic (psia)" & vbTab & "Min PStatic (psia)" & vbTab & "Max Flow (lbm/s)" & vbTab & "Min Flow (lbm/s)")
        For Each Pipe In PipeStart.Keys
            For s = 0 To PipeStations(Pipe)
                Writer.WriteLine(String.Join(vbTab, {"SUMMARY", CStr(Pipe), CStr(s),
                    Num(StationExtreme(Pipe, s, transFilePipeEnum.transFilePipePressureStag, MaxMinEnum.MaxFlag)),
                    Num(StationExtreme(Pipe, s, transFilePipeEnum.transFilePipePressureStag, MaxMinEnum.MinFlag)),
                    Num(StationExtreme(Pipe, s, transFilePipeEnum.transFilePipePressureStatic, MaxMinEnum.MaxFlag)),
                    Num(StationExtreme(Pipe, s, transFilePipeEnum.transFilePipePressureStatic, MaxMinEnum.MinFlag)),
                    Num(StationExtreme(Pipe, s, transFilePipeEnum.transFilePipeMassFlow, MaxMinEnum.MaxFlag)),
                    Num(StationExtreme(Pipe, s, transFilePipeEnum.transFilePipeMassFlow, MaxMinEnum.MinFlag))}))
            Next
        Next
        ClearLoaded()
    End Sub

    ''' <summary>Notes in the file which design alerts were reached (none are kept in this build).</summary>
    Public Sub WriteWHDesignAlertStatus()
    End Sub

    ''' <summary>Notes in the file each force set's largest and smallest force over the run (lbf) and their times.</summary>
    Public Sub WriteForceSetInfo()
        If Writer Is Nothing OrElse ForceSetManager.Count = 0 Then Return
        Writer.WriteLine("FORCESET" & vbTab & "ID" & vbTab & "Name" & vbTab & "Max Force (lbf)" & vbTab & "Time of Max (s)" & vbTab & "Min Force (lbf)" & vbTab & "Time of Min (s)")
        For i = 1 To ForceSetManager.Count
            With ForceSetManager(i)
                Writer.WriteLine(String.Join(vbTab, {"FORCESET", CStr(.ID), .ForceSetName, Num(.MaxForce), Num(.TimeOfMax), Num(.MinForce), Num(.TimeOfMin)}))
            End With
        Next
    End Sub

    ''' <summary>
    ''' Continuing a run from a checkpoint: the file keeps its steps up to the checkpoint's time
    ''' and the run appends after them.
    ''' </summary>
    Public Sub SetupForCheckpointContinuation()
        Dim Time As Double = If(GlobalDeclarations.Checkpoint IsNot Nothing, GlobalDeclarations.Checkpoint.AnalysisData.CurrentTime, LastTimeWritten)
        TruncateAfterTime(Time)
        Writer = New StreamWriter(FileName, True)
        HeaderWritten = True
    End Sub

    ''' <summary>Drops the records (and the summary) after a time; the file stays as it was (open or closed).</summary>
    Public Sub TruncateAfterTime(Time As Double)
        Dim WasWriting As Boolean = Writer IsNot Nothing
        If WasWriting Then Writer.Close() : Writer = Nothing
        ClearLoaded()
        If Not File.Exists(FileName) Then Return
        Dim Kept As New List(Of String)
        For Each Line In File.ReadAllLines(FileName)
            Dim Parts = Line.Split(vbTab(0))
            If Parts(0) = "SUMMARY" OrElse Parts(0) = "FORCESET" Then Continue For
            If (Parts(0) = "STEP" OrElse Parts(0) = "BUBBLES" OrElse Parts(0) = "FORCES") AndAlso CSng(Double.Parse(Parts(1), Inv)) > CSng(Time) Then Continue For
            Kept.Add(Line)
        Next
        File.WriteAllLines(FileName, Kept)
        If WasWriting Then Writer = New StreamWriter(FileName, True) : HeaderWritten = True
    End Sub

#Region "Reading back"

    ''' <summary>
    ''' One pipe station's values over records StartIndex..EndIndex (clipped to the file), into
    ''' Data from index ArrayOffset on. Pressures are converted to Units unless "None".
    ''' </summary>
    Public Sub GetRangePipeWHValues(ValueType As transFilePipeEnum, PipeNumber As Integer, Station As Integer, ByRef EndStation As Integer,
                                    ByRef Data() As Single, ArrayOffset As Integer, Reserved As Integer, StartIndex As Integer, EndIndex As Integer,
                                    Units As String, Optional Flag1 As Boolean = False, Optional Flag2 As Boolean = False, Optional Progress As Object = Nothing)
        EnsureLoaded()
        Dim Last = Math.Min(EndIndex, Rows.Count - 1)
        ReDim Data(Math.Max(ArrayOffset + Last - StartIndex, 0))
        For r = StartIndex To Last
            Data(ArrayOffset + r - StartIndex) = CSng(PipeValue(r, PipeNumber, Station, ValueType, Units))
        Next
        EndStation = Station
    End Sub

    ''' <summary>
    ''' One junction's values over records StartIndex..EndIndex (clipped to the file), into Data
    ''' from index ArrayOffset on; LastIndex is the last index of Data filled. Called on the class
    ''' as well, so it reads the run's file (TransOutFile).
    ''' </summary>
    Public Shared Sub GetRangeJunctionWHValues(ValueType As transJctOutEnum, JctNumber As Integer, ByRef LastIndex As Long, ByRef Data() As Single,
                                               ArrayOffset As Integer, Reserved As Integer, StartIndex As Integer, EndIndex As Integer,
                                               Units As String, Optional Flag1 As Boolean = False, Optional Flag2 As Boolean = False, Optional Progress As Object = Nothing,
                                               Optional Flag3 As Boolean = False, Optional MaxMin As MaxMinEnum = MaxMinEnum.MaxFlag, Optional Reserved2 As Integer = -1, Optional Reserved3 As Integer = -1)
        Dim OutFile = TransOutFile
        OutFile.EnsureLoaded()
        Dim Last = Math.Min(EndIndex, OutFile.Rows.Count - 1)
        ReDim Data(Math.Max(ArrayOffset + Last - StartIndex, 0))
        For r = StartIndex To Last
            Data(ArrayOffset + r - StartIndex) = CSng(OutFile.JctValue(r, JctNumber, ValueType, Units))
        Next
        LastIndex = ArrayOffset + Last - StartIndex
    End Sub

    ''' <summary>A pipe station's value at one record.</summary>
    Public Function GetSinglePipeTransWHValue(ValueType As transFilePipeEnum, PipeNumber As Integer, Station As Integer, Reserved As Integer,
                                              RecordIndex As Integer, Units As String, Optional Flag1 As Boolean = False) As Single
        EnsureLoaded()
        Return CSng(PipeValue(RecordIndex, PipeNumber, Station, ValueType, Units))
    End Function

    ''' <summary>The maximum or minimum over the run at one pipe station.</summary>
    Public Function GetMaxMinTransWHSummaryValue(ValueType As transFilePipeEnum, PipeNumber As Integer, Station As Integer, MaxMin As MaxMinEnum,
                                                 Units As String, Optional Flag1 As Boolean = False) As Single
        EnsureLoaded()
        Return CSng(ConvertValue(StationExtreme(PipeNumber, Station, ValueType, MaxMin), ValueType, Units))
    End Function

    ''' <summary>The maximum or minimum over the run and all stations of a pipe; TimeOfMax is its time (s).</summary>
    Public Function GetMaxMinWHValueOverall(ValueType As transFilePipeEnum, PipeNumber As Integer, ByRef TimeOfMax As Single, MaxMin As MaxMinEnum,
                                            Units As String, Optional Flag1 As Boolean = False) As Single
        EnsureLoaded()
        Dim Best As Double = If(MaxMin = MaxMinEnum.MaxFlag, Double.MinValue, Double.MaxValue)
        For r = 0 To Rows.Count - 1
            For s = 0 To PipeStations(PipeNumber)
                Dim v = PipeValue(r, PipeNumber, s, ValueType, "None")
                If If(MaxMin = MaxMinEnum.MaxFlag, v > Best, v < Best) Then Best = v : TimeOfMax = CSng(Times(r))
            Next
        Next
        Return CSng(ConvertValue(Best, ValueType, Units))
    End Function

    ''' <summary>The maximum or minimum of a junction value over records 0..LastIndex.</summary>
    Public Function GetMaxMinJunctionWHValues(ValueType As transJctOutEnum, JctNumber As Integer, MaxMin As MaxMinEnum, LastIndex As Integer) As Single
        EnsureLoaded()
        Dim Best As Double = If(MaxMin = MaxMinEnum.MaxFlag, Double.MinValue, Double.MaxValue)
        For r = 0 To Math.Min(LastIndex, Rows.Count - 1)
            Dim v = JctValue(r, JctNumber, ValueType, "None")
            If If(MaxMin = MaxMinEnum.MaxFlag, v > Best, v < Best) Then Best = v
        Next
        Return CSng(Best)
    End Function

    ''' <summary>How many gas bubbles the file holds at a record.</summary>
    Public Function GetNumGasBubblesForTimeStep(RecordIndex As Integer) As Integer
        EnsureLoaded()
        Dim List As List(Of String()) = Nothing
        Return If(Bubbles.TryGetValue(RecordIndex, List), List.Count, 0)
    End Function

    ''' <summary>
    ''' Bubble BubbleNumber (from 1) at a record: its id, its segment count and five values per
    ''' segment (pipe number, start cut, end cut, up height, down height).
    ''' </summary>
    Public Sub GetGasBubbleInfoForTimeStep(RecordIndex As Integer, BubbleNumber As Integer, ByRef BubbleID As Integer, ByRef NumSegments As Integer, ByRef Info As List(Of Single))
        EnsureLoaded()
        Dim Parts = Bubbles(RecordIndex)(BubbleNumber - 1)
        BubbleID = CInt(Parts(0))
        NumSegments = CInt(Parts(1))
        Info = Parts.Skip(2).Select(Function(v) CSng(Double.Parse(v, Inv))).ToList
    End Sub

    ''' <summary>
    ''' A force set's force (lbf) at the records from StartTime to StopTime, into Values from index 1
    ''' on (as FFTData takes them): the pressure part, with the momentum and friction parts when
    ''' asked for. StartIndex becomes the first record's index.
    ''' </summary>
    Public Sub GetRangeForceValues(ByRef StartIndex As Integer, IncludeMomentum As Boolean, IncludeFriction As Boolean, ForceSetID As Integer, ByRef Values() As Single,
                                   StartTime As Single, StopTime As Single, Flag As Boolean, Progress As Object)
        EnsureLoaded()
        Dim Records = Enumerable.Range(0, Rows.Count).Where(Function(r) CSng(Times(r)) >= StartTime AndAlso CSng(Times(r)) <= StopTime).ToList
        StartIndex = If(Records.Count > 0, Records(0), 0)
        ReDim Values(Records.Count)
        For k = 0 To Records.Count - 1
            Dim Parts = Forces(Records(k))(ForceSetID)
            Values(k + 1) = CSng(Parts(0) + If(IncludeMomentum, Parts(1), 0) + If(IncludeFriction, Parts(2), 0))
        Next
    End Sub

    Private Function PipeValue(Record As Integer, PipeNumber As Integer, Station As Integer, ValueType As transFilePipeEnum, Units As String) As Double
        Dim Row = Rows(Record)
        Dim Column = PipeStart(PipeNumber) + Station * PipeColumns
        Dim Value As Double
        Select Case ValueType
            Case transFilePipeEnum.transFilePipePressureStag : Value = Row(Column)
            Case transFilePipeEnum.transFilePipePressureStatic : Value = Row(Column + 1)
            Case transFilePipeEnum.transFilePipeMassFlowUp : Value = Row(Column + 2)
            Case transFilePipeEnum.transFilePipeMassFlowDown : Value = Row(Column + 3)
            Case Else : Value = (Row(Column + 2) + Row(Column + 3)) / 2
        End Select
        Return ConvertValue(Value, ValueType, Units)
    End Function

    Private Function JctValue(Record As Integer, JctNumber As Integer, ValueType As transJctOutEnum, Units As String) As Double
        Dim Column = JctStart(JctNumber)
        Dim Value As Double
        Select Case ValueType
            Case transJctOutEnum.transJctPressure
                Value = Rows(Record)(Column)
                If Units <> "None" AndAlso Units <> "" Then Value = Units_Mod.ConvertPressure(Value, "psia", Units)
            Case transJctOutEnum.transJctMassIn : Value = Rows(Record)(Column + 1)
            Case transJctOutEnum.eTransSurgeTankLevel : Value = Rows(Record)(Column + 2)
            Case transJctOutEnum.transJctOutAirValveGasVolumeTotal : Value = Rows(Record)(Column + 3)
            Case transJctOutEnum.transJctWeirUpHeight : Value = Rows(Record)(Column + 4)
        End Select
        Return Value
    End Function

    Private Function StationExtreme(PipeNumber As Integer, Station As Integer, ValueType As transFilePipeEnum, MaxMin As MaxMinEnum) As Double
        Dim Best As Double = If(MaxMin = MaxMinEnum.MaxFlag, Double.MinValue, Double.MaxValue)
        For r = 0 To Rows.Count - 1
            Dim v = PipeValue(r, PipeNumber, Station, ValueType, "None")
            If If(MaxMin = MaxMinEnum.MaxFlag, v > Best, v < Best) Then Best = v
        Next
        Return Best
    End Function

    ''' <summary>Pressures from psia into Units; other values stay in solver units.</summary>
    Private Shared Function ConvertValue(Value As Double, ValueType As transFilePipeEnum, Units As String) As Double
        If Units = "None" OrElse Units = "" Then Return Value
        If ValueType = transFilePipeEnum.transFilePipePressureStag OrElse ValueType = transFilePipeEnum.transFilePipePressureStatic Then
            Return Units_Mod.ConvertPressure(Value, "psia", Units)
        End If
        Return Value
    End Function

    Private Sub EnsureLoaded()
        If Loaded Then Return
        If Writer IsNot Nothing Then Writer.Flush()
        EnsureLoadedFromDisk()
    End Sub

    Private Sub EnsureLoadedFromDisk()
        If Not Loaded AndAlso File.Exists(FileName) Then Load()
    End Sub

    Private Sub ClearLoaded()
        Loaded = False
        PipeStart.Clear() : PipeStations.Clear() : JctStart.Clear()
        Times.Clear() : Rows.Clear() : Bubbles.Clear() : Forces.Clear()
    End Sub

    ''' <summary>Reads the file's layout and records.</summary>
    Private Sub Load()
        ClearLoaded()
        Using Reader As New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), Text As New StreamReader(Reader)
            Do
                Dim Line = Text.ReadLine()
                If Line Is Nothing Then Exit Do
                Dim Parts = Line.Split(vbTab(0))
                Select Case Parts(0)
                    Case "PIPES"
                        Dim Column = 0
                        For Each Entry In Parts.Skip(1)
                            Dim NumberAndSections = Entry.Split(":"c)
                            PipeStart(CInt(NumberAndSections(0))) = Column
                            PipeStations(CInt(NumberAndSections(0))) = CInt(NumberAndSections(1))
                            Column += (CInt(NumberAndSections(1)) + 1) * PipeColumns
                        Next
                        JctStart.Add(-1, Column)
                    Case "JUNCTIONS"
                        Dim Column = JctStart(-1)
                        JctStart.Remove(-1)
                        For Each Entry In Parts.Skip(1)
                            JctStart(CInt(Entry)) = Column
                            Column += JctColumns
                        Next
                    Case "STEP"
                        Times.Add(Double.Parse(Parts(1), Inv))
                        Rows.Add(Parts.Skip(2).Select(Function(v) Double.Parse(v, Inv)).ToArray)
                    Case "BUBBLES"
                        Dim List As New List(Of String())
                        For Each Bubble In Parts.Skip(3)
                            List.Add(Bubble.Split(" "c))
                        Next
                        Bubbles(Rows.Count - 1) = List
                    Case "FORCES"
                        Dim Sets As New Dictionary(Of Integer, Double())
                        For Each Entry In Parts.Skip(2)
                            Dim Numbers = Entry.Split(" "c)
                            Sets(CInt(Numbers(0))) = Numbers.Skip(1).Select(Function(v) Double.Parse(v, Inv)).ToArray
                        Next
                        Forces(Rows.Count - 1) = Sets
                End Select
            Loop
        End Using
        Loaded = True
    End Sub

#End Region

    Private Shared Function Num(Value As Double) As String
        Return Value.ToString("R", Inv)
    End Function

    ''' <summary>A value of a junction's sub-object (e.g. JSurgeTank.LiquidHeightFt); 0 when the junction has none.</summary>
    Private Shared Function SubObjectValue(Jct As Object, SubObject As String, Member As String) As Double
        Try
            Dim Owner = CallByName(Jct, SubObject, CallType.Get)
            If Owner Is Nothing Then Return 0
            Return CDbl(CallByName(Owner, Member, CallType.Get))
        Catch ex As MissingMemberException
            Return 0
        End Try
    End Function

    ''' <summary>A field of the transient solver's module (e.g. CurrentTime), or Fallback when the solver is not there.</summary>
    Friend Shared Function SolverModuleValue(Name As String, Fallback As Object) As Object
        Dim Solver = GetType(TransientOutputFile).Assembly.GetType("CodeBase.SolverTransient_Mod")
        Dim Field = Solver?.GetField(Name, Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
        Return If(Field Is Nothing, Fallback, Field.GetValue(Nothing))
    End Function

    ''' <summary>Calls a function of the transient solver's module (ByRef arguments come back in Args), or gives Fallback.</summary>
    Friend Shared Function SolverModuleCall(Name As String, Args As Object(), Fallback As Object) As Object
        Dim Solver = GetType(TransientOutputFile).Assembly.GetType("CodeBase.SolverTransient_Mod")
        Dim Method = Solver?.GetMethod(Name, Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
        Return If(Method Is Nothing, Fallback, Method.Invoke(Nothing, Args))
    End Function

End Class
