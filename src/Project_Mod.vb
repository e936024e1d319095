Imports System.Globalization
Imports System.IO
Imports System.Reflection

''' <summary>
''' Opening a project file into the model. A project file is INI-like: [SYSTEM], [TRANSIENT CONTROL],
''' [SECTIONING] and [PULSATION] set ComponentData's SystemData, TransientControl, SectioningData and
''' PFAParameters; [PIPE n] and [JUNCTION n] (n = 1, 2, ...) set PipeObj(n) and JctObj(n), [FORCE SET n]
''' the force sets (ForceSetManager; "Pipes= 1 2" lists the pipe numbers along the path). Each line is
''' "Member= value", named after the member it sets: "JValve.SteadyCv= 50" sets a sub-object's member,
''' "TransientData(0).Rows= 0 100; 5 0" an array element's. A list of numbers is written with spaces
''' between them; a table is rows of numbers separated by ";". The file holds the steady-state
''' solution that the transient starts from.
''' </summary>
Public Module Project_Mod

    ' The file of the project that is open; "" for a new one.
    Private OpenedProjectPathName As String = ""

    ''' <summary>
    ''' Opens the project ProjectPathName. A missing or broken file is reported and the current
    ''' project stays.
    ''' </summary>
    Public Sub OldProject()
        Try
            If Not FileExists(ProjectPathName) Then Throw New FormatException("the file was not found.")
            ReadProjectFile(ProjectPathName)
        Catch ex As FormatException
            ShowMessage($"The project file {ProjectPathName} could not be opened: {ex.Message}", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, FORMMDI)
            ProjectPathName = OpenedProjectPathName
            ProjectName = If(ProjectPathName = "", "Untitled", Path.GetFileNameWithoutExtension(ProjectPathName))
            Exit Sub
        End Try
        OpenedProjectPathName = ProjectPathName
        ProjectDir = GetFolderPathOnly(ProjectPathName)
        ProjectName = Path.GetFileNameWithoutExtension(ProjectPathName)
        ModelSavedFlag = ModelSaveFlagEnum.modelIsSaved
    End Sub

    ''' <summary>Reads a project file into the model; the model is only replaced when the whole file reads.</summary>
    Private Sub ReadProjectFile(FileName As String)
        Dim System = ReadSection(New SystemDataType, "[SYSTEM]", FileName, True)
        Dim Transient = ReadSection(New TransientControlStyle, "[TRANSIENT CONTROL]", FileName, False)
        Dim Sectioning As New SectioningProperties
        LoadSectioningDefaults(Sectioning)
        Sectioning = ReadSection(Sectioning, "[SECTIONING]", FileName, False)
        Dim Pulsation = ReadSection(New PFAParamsStruct, "[PULSATION]", FileName, False)
        Dim Pipes = ReadObjects(Of Pipe_Cls)("PIPE", FileName)
        Dim Jcts = ReadObjects(Of JunctionCommon)("JUNCTION", FileName)
        Dim ForceSets = ReadObjects(Of ForceSet)("FORCE SET", FileName)
        For i = 1 To Pipes.Length - 1
            For Each j In {Pipes(i).UpstreamJctIndex, Pipes(i).DownstreamJctIndex}
                If j < 1 Or j >= Jcts.Length Then Throw New FormatException($"[PIPE {i}] connects to junction {j}, which has no section [JUNCTION {j}].")
            Next
        Next
        For i = 1 To ForceSets.Length - 1
            For Each p In ForceSets(i).Pipes
                If Not Pipes.Skip(1).Any(Function(Pipe) Pipe.Number = p) Then Throw New FormatException($"[FORCE SET {i}] lists pipe {p}, which has no section [PIPE n].")
            Next
        Next
        SystemData = System
        TransientControl = Transient
        SectioningData = Sectioning
        PFAParameters = Pulsation
        PipeObj = Pipes
        JctObj = Jcts
        ForceSetManager.ForceSets = ForceSets
        MaxPipeIndex = Pipes.Length - 1
        MaxJctIndex = Jcts.Length - 1
    End Sub

    ''' <summary>Reads [NAME 1], [NAME 2], ... into a 1-based array of new objects (index 0 is unused).</summary>
    Private Function ReadObjects(Of T As New)(Name As String, FileName As String) As T()
        Dim Objects As New List(Of T) From {New T}
        Do
            Dim Heading = $"[{Name} {Objects.Count}]"
            Dim Values = ReadINISection(Heading, FileName)
            If Values.Count = 0 Then Exit Do
            Objects.Add(SetMembers(New T, Heading, Values))
        Loop
        Return Objects.ToArray
    End Function

    ''' <summary>Sets Target's members from one section of the file.</summary>
    Private Function ReadSection(Of T)(Target As T, Heading As String, FileName As String, Required As Boolean) As T
        Dim Values = ReadINISection(Heading, FileName)
        If Required And Values.Count = 0 Then Throw New FormatException($"the section {Heading} is missing.")
        Return SetMembers(Target, Heading, Values)
    End Function

    ''' <summary>Sets Target's members from the section's Values.</summary>
    Private Function SetMembers(Of T)(Target As T, Heading As String, Values As Dictionary(Of String, String)) As T
        Dim Boxed As Object = Target
        For Each Entry In Values
            Try
                Boxed = SetMember(Boxed, Entry.Key, Entry.Value)
            Catch ex As Exception When TypeOf ex Is FormatException Or TypeOf ex Is OverflowException Or TypeOf ex Is MissingMemberException
                Throw New FormatException($"{Heading} {Entry.Key}= {Entry.Value}: {ex.Message}")
            End Try
        Next
        Return CType(Boxed, T)
    End Function

    ''' <summary>Sets the member that MemberPath names ("A.B(2).C") on Target; returns Target, boxed when it is a structure.</summary>
    Private Function SetMember(Target As Object, MemberPath As String, Value As String) As Object
        Dim Dot = MemberPath.IndexOf("."c)
        Dim Name = If(Dot < 0, MemberPath, MemberPath.Substring(0, Dot)).Trim
        Dim Rest = If(Dot < 0, Nothing, MemberPath.Substring(Dot + 1))
        Dim Index = -1
        Dim Paren = Name.IndexOf("("c)
        If Paren > 0 AndAlso Name.EndsWith(")") Then
            Index = ParseValue(Name.Substring(Paren + 1, Name.Length - Paren - 2), GetType(Integer))
            Name = Name.Substring(0, Paren)
        End If
        Dim Member = Target.GetType.GetMember(Name, MemberTypes.Field Or MemberTypes.Property, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase).
            FirstOrDefault(Function(m) TypeOf m Is FieldInfo OrElse CType(m, PropertyInfo).CanWrite AndAlso CType(m, PropertyInfo).GetIndexParameters.Length = 0)
        If Member Is Nothing Then Throw New MissingMemberException($"unknown key {Name}.")
        Dim MemberType = If(TypeOf Member Is FieldInfo, CType(Member, FieldInfo).FieldType, CType(Member, PropertyInfo).PropertyType)
        Dim Current = If(TypeOf Member Is FieldInfo, CType(Member, FieldInfo).GetValue(Target), CType(Member, PropertyInfo).GetValue(Target))
        Dim NewValue As Object
        If Index >= 0 Then
            If Not MemberType.IsArray OrElse Index > 100000 Then Throw New FormatException($"{Name} is not a list.")
            Dim Items = CType(Current, Array)
            If Items Is Nothing OrElse Items.Length <= Index Then
                Dim Longer = Array.CreateInstance(MemberType.GetElementType, Index + 1)
                If Items IsNot Nothing Then Array.Copy(Items, Longer, Items.Length)
                Items = Longer
            End If
            Items.SetValue(SetItem(Items.GetValue(Index), MemberType.GetElementType, Rest, Value), Index)
            NewValue = Items
        Else
            NewValue = SetItem(Current, MemberType, Rest, Value)
        End If
        If TypeOf Target Is ValueType Then
            ' Passed as a ValueType, the structure's box is the one set, not a copy of it.
            CType(Member, FieldInfo).SetValue(DirectCast(Target, ValueType), NewValue)
        ElseIf TypeOf Member Is FieldInfo Then
            CType(Member, FieldInfo).SetValue(Target, NewValue)
        Else
            CType(Member, PropertyInfo).SetValue(Target, NewValue)
        End If
        Return Target
    End Function

    Private Function SetItem(Current As Object, ItemType As Type, Rest As String, Value As String) As Object
        If Rest Is Nothing Then Return ParseValue(Value, ItemType)
        If Current Is Nothing Then Current = Activator.CreateInstance(ItemType)
        Return SetMember(Current, Rest, Value)
    End Function

    ''' <summary>A value of the file in the member's type: a number, a name or number for an enum, -1/0 or True/False, a list or a table.</summary>
    Private Function ParseValue(Text As String, ValueType As Type) As Object
        Text = Text.Trim
        If ValueType Is GetType(String) Then Return Text
        If ValueType Is GetType(Boolean) Then
            Dim Flag As Boolean
            If Boolean.TryParse(Text, Flag) Then Return Flag
            Return CDbl(ParseValue(Text, GetType(Double))) <> 0
        End If
        If ValueType.IsEnum Then
            If Not Text.Length = 0 AndAlso Char.IsLetter(Text(0)) Then Return [Enum].Parse(ValueType, Text, True)
            Return [Enum].ToObject(ValueType, ParseValue(Text, GetType(Integer)))
        End If
        If ValueType Is GetType(List(Of Double())) Then
            Return Text.Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(Row) CType(ParseValue(Row, GetType(Double())), Double())).ToList
        End If
        If ValueType.IsArray Then
            Dim Parts = Text.Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
            Dim Items = Array.CreateInstance(ValueType.GetElementType, Parts.Length)
            For i = 0 To Parts.Length - 1
                Items.SetValue(ParseValue(Parts(i), ValueType.GetElementType), i)
            Next
            Return Items
        End If
        Dim Number As Double
        If Not Double.TryParse(Text, NumberStyles.Float, CultureInfo.InvariantCulture, Number) Then Throw New FormatException($"""{Text}"" is not a number.")
        Return Convert.ChangeType(Number, ValueType, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The index in JctObj of the junction numbered Tag; 0 when there is none.</summary>
    Public Function JctIndexFromTag(Tag As Integer) As Integer
        For i = 1 To MaxJctIndex
            If JctObj(i) IsNot Nothing AndAlso JctObj(i).Number = Tag Then Return i
        Next
        Return 0
    End Function

    ''' <summary>The index in PipeObj of the pipe numbered Tag; 0 when there is none.</summary>
    Public Function PipeIndexFromTag(Tag As Integer) As Integer
        For i = 1 To MaxPipeIndex
            If PipeObj(i) IsNot Nothing AndAlso PipeObj(i).Number = Tag Then Return i
        Next
        Return 0
    End Function

End Module
