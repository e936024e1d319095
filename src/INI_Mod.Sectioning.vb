Imports System.Globalization
Imports System.IO

''' <summary>The user's sectioning defaults, kept in the INI's [SECTIONING DEFAULTS] section.</summary>
Partial Public Module INI_Mod

    Private Const SectioningHeading As String = "[SECTIONING DEFAULTS]"

    ''' <summary>
    ''' The defaults a model's sectioning starts from: the user's defaults from the INI where set,
    ''' else the program's (Automatic, the standard 10 % variance, 1 section, 0.0001 s).
    ''' </summary>
    Public Sub LoadSectioningDefaults(ByRef Props As SectioningProperties)
        Read_INI_Sectioning(Props)
    End Sub

    ''' <summary>Reads the user's sectioning defaults into Props; keys the INI lacks get the program's defaults.</summary>
    Public Sub Read_INI_Sectioning(ByRef Props As SectioningProperties)
        Props.SearchMode = SectioningProperties.SearchModes.Automatic
        Props.UseStandardVariance = True
        Props.UserVariancePercent = 10
        Props.FixedSectionCount = 1
        Props.FixedTimeStepSeconds = 0.0001
        Dim Values = ReadINISection(SectioningHeading)
        Dim Text As String = Nothing
        If Values.TryGetValue("SearchMode", Text) Then Props.SearchMode = CType(CInteger(Text), SectioningProperties.SearchModes)
        Props.UseStandardVariance = INIBool(Values, "UseStandardVariance", Props.UseStandardVariance)
        If Values.TryGetValue("UserVariancePercent", Text) Then Props.UserVariancePercent = INISingle(Text, Props.UserVariancePercent)
        If Values.TryGetValue("FixedSectionCount", Text) Then Props.FixedSectionCount = CInteger(Text)
        If Values.TryGetValue("FixedTimeStepSeconds", Text) Then Props.FixedTimeStepSeconds = INISingle(Text, Props.FixedTimeStepSeconds)
    End Sub

    ''' <summary>Writes the model's sectioning settings (SectioningData) as the user's defaults.</summary>
    Public Sub Write_INI_Sectioning()
        With ComponentData.SectioningData
            WriteINISection(SectioningHeading, New Dictionary(Of String, String) From {
                {"SearchMode", CInt(.SearchMode).ToString},
                {"UseStandardVariance", BoolText(.UseStandardVariance)},
                {"UserVariancePercent", .UserVariancePercent.ToString("R", CultureInfo.InvariantCulture)},
                {"FixedSectionCount", .FixedSectionCount.ToString},
                {"FixedTimeStepSeconds", .FixedTimeStepSeconds.ToString("R", CultureInfo.InvariantCulture)}})
        End With
    End Sub

    ''' <summary>Checks that the INI can be read: ErrorCode is 0 when it can, 1 when it is missing, 2 when it cannot be opened.</summary>
    Public Sub CheckINIFile(ByRef ErrorCode As Integer)
        ErrorCode = 0
        If Not FileExists(INI_FileName) Then
            ErrorCode = 1
            Exit Sub
        End If
        Try
            Using Stream = File.OpenRead(INI_FileName)
            End Using
        Catch ex As IOException
            ErrorCode = 2
        Catch ex As UnauthorizedAccessException
            ErrorCode = 2
        End Try
    End Sub

    Private Function INISingle(Text As String, DefaultValue As Single) As Single
        Dim Value As Single
        Return If(Single.TryParse(Text, NumberStyles.Float, CultureInfo.InvariantCulture, Value), Value, DefaultValue)
    End Function

End Module
