Imports System.Globalization
Imports System.IO
Imports System.Threading

''' <summary>The set-up steps the start runs: version, paths, command line, defaults and a new project.</summary>
Public Module Startup_Mod

    Public AppVersionMajor As Integer, AppVersionMinor As Integer, AppVersionBuild As Integer

    ''' <summary>Stores the assembly's major, minor and build numbers for GetAppVersionString.</summary>
    Public Sub SetVersionInfo()
        With My.Application.Info.Version
            AppVersionMajor = .Major
            AppVersionMinor = .Minor
            AppVersionBuild = .Build
        End With
        RENVEVIAAppNameVer = $"{RENVEVIAAppName} {AppVersionMajor}"
    End Sub

    ''' <summary>Release9 gives "major.minor", Release8 "major.minor.build", Release4 "major".</summary>
    Public Function GetAppVersionString(Kind As AppVersionInfoEnum) As String
        Select Case Kind
            Case AppVersionInfoEnum.versioninfoRelease9 : Return $"{AppVersionMajor}.{AppVersionMinor}"
            Case AppVersionInfoEnum.versioninfoRelease8 : Return $"{AppVersionMajor}.{AppVersionMinor}.{AppVersionBuild}"
            Case Else : Return CStr(AppVersionMajor)
        End Select
    End Function

    ''' <summary>The copyright line; with WithCompany the company's name follows it.</summary>
    Public Function GetCopyrightInfo(WithCompany As Boolean) As String
        Return If(WithCompany, $"{My.Application.Info.Copyright}, {My.Application.Info.CompanyName}", My.Application.Info.Copyright)
    End Function

    ''' <summary>
    ''' Reads the command line: "-testbattery folder" runs the projects listed in that folder
    ''' silently and exits; with "-debugcheckpoints" each of those runs stops half way on a
    ''' checkpoint and continues from it.
    ''' </summary>
    Public Sub ParseCommandLineArgs()
        Dim Args = Environment.GetCommandLineArgs()
        StartedFromCommandLine = Args.Length > 1
        For I = 1 To Args.Length - 1
            If String.Compare(Args(I), "-testbattery", True) = 0 AndAlso I < Args.Length - 1 Then
                CLTestBatteryMode = True
                CLTestBatteryPath = Args(I + 1)
            ElseIf String.Compare(Args(I), "-debugcheckpoints", True) = 0 Then
                BatchFlagDebugCreateCheckpointFiles = True
            End If
        Next
    End Sub

    ''' <summary>Numbers are read and written with a point for decimals, whatever the user's locale.</summary>
    Public Sub SetRegionalSettings()
        Dim Culture = CType(Thread.CurrentThread.CurrentCulture.Clone, CultureInfo)
        Culture.NumberFormat.NumberDecimalSeparator = "."
        Culture.NumberFormat.NumberGroupSeparator = ","
        Thread.CurrentThread.CurrentCulture = Culture
    End Sub

    ''' <summary>
    ''' Fills PathObj: 1 user library, 2 network library list, 3 user library list, 4 internal
    ''' library, 5 INI, 6 custom toolbar, 11 the previous version's INI, 13 the checked program
    ''' file, 16 the previous version's user library. All user files are in the user's own folder.
    ''' </summary>
    Public Sub SetupGlobalPaths()
        Dim UserFolder = UserDataFolder()
        Dim OldFolder = Path.Combine(Path.GetDirectoryName(UserFolder), CStr(AppVersionMajor - 1))
        For I = 0 To UBound(PathObj)
            PathObj(I) = New PathType
        Next
        SetPath(1, UserFolder, "UserLibrary.dat")
        SetPath(2, ProgramFolder(), "ADB_network.dat")
        SetPath(3, UserFolder, $"ADB_user{AppVersionMajor}.dat")
        SetPath(4, UserFolder, "InternalLibrary.dat")
        SetPath(5, UserFolder, $"{AppName}{AppVersionMajor}.ini")
        SetPath(6, UserFolder, "CustomToolbar.dat")
        SetPath(11, OldFolder, $"{AppName}{AppVersionMajor - 1}.ini")
        SetPath(13, ProgramFolder(), "MatLib.dll")
        SetPath(16, OldFolder, "UserLibrary.dat")
    End Sub

    Private Sub SetPath(Index As Integer, Folder As String, FileName As String)
        PathObj(Index).FileName = FileName
        PathObj(Index).FileNameAndPath = Path.Combine(Folder, FileName)
    End Sub

    ''' <summary>The examples folder when the package copied one, else the user's documents folder.</summary>
    Public Function GetExampleFilesPath() As String
        Dim Documents = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Dim Examples = Path.Combine(Documents, "Mimerix", $"{AppName} {My.Application.Info.Version.Major}", "Examples")
        If Directory.Exists(Examples) Then Return Examples
        If Directory.Exists(Documents) Then Return Documents
        Return CurDir()
    End Function

    ''' <summary>Reads a value kept under the program's key in the user's registry.</summary>
    Public Sub GetKeyInfoFromRegistry(KeyName As String, ByRef Success As Boolean, ByRef Value As String)
        Success = False
        Value = ""
        Try
            Using Key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey($"Software\Mimerix\{AppName}")
                If Key Is Nothing Then Exit Sub
                Dim Read = Key.GetValue(KeyName)
                If Read Is Nothing Then Exit Sub
                Value = Read.ToString
                Success = True
            End Using
        Catch ex As Exception
            Success = False
        End Try
    End Sub

    ''' <summary>No add-on module is on until its licence is checked out.</summary>
    Public Sub LoadModuleStartDefaults()
        PFAEnabled = False
        PulsePakMode = False
    End Sub

    ''' <summary>Loss factors of 90-degree bends against bend radius over diameter.</summary>
    Public Sub SetupMillerElbowKFactors(ByRef Table() As MillerElbowKFactorStruct)
        Dim Ratios = {1.0, 1.5, 2.0, 3.0, 4.0, 6.0, 8.0, 10.0}
        Dim Factors = {0.35, 0.25, 0.21, 0.18, 0.17, 0.16, 0.17, 0.18}
        ReDim Table(Ratios.Length - 1)
        For I = 0 To Ratios.Length - 1
            Table(I).RadiusRatio = Ratios(I)
            Table(I).KFactor = Factors(I)
        Next
    End Sub

    ''' <summary>Tank end caps, with each cap's volume as a fraction of a sphere of the tank's diameter.</summary>
    Public Sub SetupTankCapGeometries(ByRef Caps() As TankCapGeometry)
        Caps = {New TankCapGeometry With {.Name = "Flat", .VolumeFactor = 0},
                New TankCapGeometry With {.Name = "Hemispherical", .VolumeFactor = 0.5},
                New TankCapGeometry With {.Name = "Elliptical 2:1", .VolumeFactor = 0.25}}
    End Sub

    ''' <summary>Starts the trace of the routines the solver is in, for its error reports.</summary>
    Public Sub InitializeCallTree()
        CallTree.Clear()
    End Sub

    Public CallTree As New Stack(Of String)

    ''' <summary>The labels the workspace shows by default: the pipes' and junctions' numbers.</summary>
    Public Sub SetUpOutputParamObjects()
        If WorkspaceLabelsPref.PipeParameters.Count > 0 Then Exit Sub
        WorkspaceLabelsPref.PipeParameters.Add(OutputParamGroupEnum.paramGroupPipeSpecial, New List(Of Tuple(Of Integer, String)) From {Tuple.Create(1, "None")})
        WorkspaceLabelsPref.JctParameters.Add(OutputParamGroupEnum.paramGroupJctSpecial, New List(Of Tuple(Of Integer, String)) From {Tuple.Create(1, "None")})
    End Sub

    ''' <summary>Reads the program's control file (control.renvevia in the user's folder) when present.</summary>
    Public Sub ReadApplicationInitializationFile()
        Dim FileName = Path.Combine(UserDataFolder(), "control.renvevia")
        If Not FileExists(FileName) Then Exit Sub
        For Each Line In File.ReadAllLines(FileName)
            Dim Pos = Line.IndexOf("="c)
            If Pos > 0 AndAlso Line.Substring(0, Pos).Trim = "ComplexityLevel" Then ComplexityLevel = CInteger(Line.Substring(Pos + 1))
        Next
    End Sub

    ''' <summary>An empty model: no pipes or junctions beyond the unused index 0.</summary>
    Public Sub InitializeProjectObjects()
        ReDim PipeObj(0)
        PipeObj(0) = New Pipe_Cls
        ReDim JctObj(0)
        JctObj(0) = New JunctionCommon
    End Sub

    ''' <summary>Starts a new, untitled project.</summary>
    Public Sub SetupNewProject()
        ProjectName = "Untitled"
        ProjectPathName = ""
        ModelSavedFlag = ModelSaveFlagEnum.modelIsSaved
        FORMMDI.Text = $"{RENVEVIAAppName} - {ProjectName}"
        FORMWorkspace.RefreshModel()
    End Sub

    ''' <summary>A demonstration copy draws its start and end nodes in grey.</summary>
    Public Sub SetDemoColors()
        If DemoType = 0 Then Exit Sub
        StartNodeColorLight = Color.Gainsboro
        StartNodeColorDark = Color.Gray
        EndNodeColorLight = Color.Gainsboro
        EndNodeColorDark = Color.Gray
    End Sub

    ''' <summary>A demonstration copy says so in the main window's title.</summary>
    Public Sub SetupDemo()
        If DemoType <> 0 AndAlso Not FORMMDI.Text.EndsWith("(Demo)") Then FORMMDI.Text &= " (Demo)"
    End Sub

End Module
