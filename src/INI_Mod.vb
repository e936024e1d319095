Imports System.IO

''' <summary>
''' The user's INI file (INI_FileName): "[HEADING]" sections of "Key= value" lines. Booleans are
''' written -1 (True) and 0 (False).
''' </summary>
Partial Public Module INI_Mod

    ''' <summary>Reads the keys of one section of the INI (or of FileName); an empty dictionary when it is missing.</summary>
    Public Function ReadINISection(Heading As String, Optional FileName As String = Nothing) As Dictionary(Of String, String)
        Dim Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If FileName Is Nothing Then FileName = INI_FileName
        If Not FileExists(FileName) Then Return Values
        For Each Line In File.ReadAllLines(FileName).SkipWhile(Function(l) String.Compare(l.Trim, Heading, True) <> 0).Skip(1).TakeWhile(Function(l) Not l.Trim.StartsWith("["))
            Dim Pos = Line.IndexOf("="c)
            If Pos > 0 Then Values(Line.Substring(0, Pos).Trim) = Line.Substring(Pos + 1).Trim
        Next
        Return Values
    End Function

    ''' <summary>Replaces one INI section with the given keys, adding the section when missing.</summary>
    Public Sub WriteINISection(Heading As String, Values As IEnumerable(Of KeyValuePair(Of String, String)))
        Dim Lines = If(FileExists(INI_FileName), File.ReadAllLines(INI_FileName).ToList, New List(Of String))
        Dim Start = Lines.FindIndex(Function(l) String.Compare(l.Trim, Heading, True) = 0)
        If Start < 0 Then
            If Lines.Count > 0 AndAlso Lines.Last.Trim.Length > 0 Then Lines.Add("")
            Start = Lines.Count
            Lines.Add(Heading)
        End If
        Dim Finish = Start + 1
        While Finish < Lines.Count AndAlso Not Lines(Finish).Trim.StartsWith("[")
            Finish += 1
        End While
        Lines.RemoveRange(Start + 1, Finish - Start - 1)
        Lines.InsertRange(Start + 1, Values.Select(Function(kv) $"{kv.Key}= {kv.Value}").Concat({""}))
        File.WriteAllLines(INI_FileName, Lines)
    End Sub

    Private Function INIBool(Values As Dictionary(Of String, String), Key As String, DefaultValue As Boolean) As Boolean
        Dim Text As String = Nothing
        If Not Values.TryGetValue(Key, Text) Then Return DefaultValue
        Return CInteger(Text) <> 0
    End Function

    Private Function BoolText(Value As Boolean) As String
        Return If(Value, "-1", "0")
    End Function

    ''' <summary>Reads the program's controls: [INI CONTROLS] EnableHPTFeatures.</summary>
    Public Sub Read_INI_INIControls()
        EnableHPTFeatures = INIBool(ReadINISection("[INI CONTROLS]"), "EnableHPTFeatures", False)
    End Sub

    ''' <summary>
    ''' Reads [GENERAL PREFERENCES]; when the section is missing (a new INI), writes the defaults so
    ''' that the next start reads them.
    ''' </summary>
    Public Sub Read_INI_GeneralPref(Stage As Integer)
        Read_INI_RecentFluids()
        Dim Values = ReadINISection("[GENERAL PREFERENCES]")
        If Values.Count = 0 Then
            Write_INI_GeneralPref()
            Exit Sub
        End If
        With ComponentData.GeneralPref
            .ShowStartUpWindow = INIBool(Values, "ShowStartUpWindow", .ShowStartUpWindow)
            .ShowActivateModulesStartup = INIBool(Values, "ShowActivateModulesStartup", .ShowActivateModulesStartup)
            .ShowNewVersionWelcomeAtStartup = INIBool(Values, "ShowNewVersionWelcomeAtStartup", .ShowNewVersionWelcomeAtStartup)
        End With
    End Sub

    Public Sub Write_INI_GeneralPref()
        With ComponentData.GeneralPref
            WriteINISection("[GENERAL PREFERENCES]", New Dictionary(Of String, String) From {
                {"ShowStartUpWindow", BoolText(.ShowStartUpWindow)},
                {"ShowActivateModulesStartup", BoolText(.ShowActivateModulesStartup)},
                {"ShowNewVersionWelcomeAtStartup", BoolText(.ShowNewVersionWelcomeAtStartup)}})
        End With
    End Sub

    ''' <summary>Marks the modules listed in [ACTIVATE MODULES] (SSL, PFA) as requested.</summary>
    Public Sub Read_INI_ActivateModules()
        Dim Values = ReadINISection("[ACTIVATE MODULES]")
        If INIBool(Values, "SSL", False) Then SSLTotkenState = copyproStateEnum.copyproStateRequested
        If INIBool(Values, "PFA", False) Then PFATotkenState = copyproStateEnum.copyproStateRequested
    End Sub

    ''' <summary>
    ''' Restores the workspace window from [LAYOUT] (written when the main window closes);
    ''' LayoutRead tells whether it was there.
    ''' </summary>
    Public Sub Read_INI_Layout()
        Dim Values = ReadINISection("[LAYOUT]")
        LayoutRead = Values.ContainsKey("Workspace")
        If Not LayoutRead Then Exit Sub
        Dim Parts = Values("Workspace").Split(","c).Select(Function(p) CInteger(p)).ToArray
        If Parts.Length = 4 Then FORMWorkspace.Bounds = New Rectangle(Parts(0), Parts(1), Parts(2), Parts(3))
        FORMWorkspace.Show()
    End Sub

    Public Sub Write_INI_Layout()
        With FORMWorkspace.Bounds
            WriteINISection("[LAYOUT]", New Dictionary(Of String, String) From {{"Workspace", $"{ .X},{ .Y},{ .Width},{ .Height}"}})
        End With
    End Sub

End Module
