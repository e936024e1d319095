''' <summary>
''' Program-wide state: debug flags, edition and licence state, the model's object arrays, the
''' main forms and the file names set up at start.
''' </summary>
Partial Public Module GlobalDeclarations

    ''' <summary>
    ''' GeneralDebugFlag is initialized to gendebugNone, the zero value, so no debug mode is on
    ''' until code assigns another.
    ''' </summary>
    Public Enum gendebugEnum
        gendebugNone = 0
        gendebugStatup = 1
        gendebugMatLib = 2
        gendebugFileRedirect = 3
    End Enum

    ''' <summary>
    ''' The ProtectionMode fields below are declared without a value, so each starts at
    ''' protectmodeNoProtection, the zero value of this enum.
    ''' </summary>
    Public Enum protectmodeEnum
        protectmodeNoProtection = 0
        protectmodeELicense = 1
    End Enum

    ''' <summary>
    ''' The TotkenState fields below have no initializer, so each starts at copyproStateUnknown
    ''' until code assigns one of the other three states.
    ''' </summary>
    Public Enum copyproStateEnum
        copyproStateUnknown = 0
        copyproStateRequested = 1
        copyproStateNotCheckedOut = 2
        copyproStateCheckedOut = 3
    End Enum

    Public Enum ModuleEnum
        ModuleNone = 0
        ModuleSSL = 1
        ModulePFA = 2
    End Enum

    ''' <summary>
    ''' The values skip from 4 to 8, so code cannot treat this enum as a contiguous range.
    ''' </summary>
    Public Enum AppVersionInfoEnum
        versioninfoRelease4 = 4
        versioninfoRelease8 = 8
        versioninfoRelease9 = 9
    End Enum

    ''' <summary>
    ''' Keys of the two dictionaries of WorkspaceLabelsPrefType; both start empty, so a lookup by
    ''' either key fails until code adds that key.
    ''' </summary>
    Public Enum OutputParamGroupEnum
        paramGroupPipeSpecial = 0
        paramGroupJctSpecial = 1
    End Enum

    Public Enum ModelSaveFlagEnum
        modelIsSaved = 0
        modelNotSaved = 1
    End Enum

    Public Enum BatchRunTypeEnum
        ProjectFileList = 0
        ScenarioList = 1
        AutomaticVariation = 2
    End Enum

    Public Enum slurrymodulesAccessEnum
        slurrymodulesUnavailable = 0
        slurrymodulesSettling = 1
    End Enum

    Public Enum analysisTypeEnum
        analysisTypeSteady = 0
        analysisTypeTransientWH = 1
    End Enum

    ''' <summary>
    ''' The graph controls enable the frequency graph buttons, and let the pulsation panel show,
    ''' only for pfaAccessUse; the other two values leave them off.
    ''' </summary>
    Public Enum pfaAccessEnum
        pfaAccessUnavailable = 0
        pfaAccessUse = 1
        pfaAccessIgnore = 2
    End Enum

    ''' <summary>The label parameters the workspace shows beside pipes and junctions.</summary>
    Public Class WorkspaceLabelsPrefType
        ''' <summary>
        ''' The New on both fields means the dictionaries exist as soon as an instance does, and the
        ''' module's WorkspaceLabelsPref is made with New too.
        ''' </summary>
        Public PipeParameters As New Dictionary(Of OutputParamGroupEnum, List(Of Tuple(Of Integer, String)))
        Public JctParameters As New Dictionary(Of OutputParamGroupEnum, List(Of Tuple(Of Integer, String)))
    End Class

    ''' <summary>One of the program's files: its name and its full path.</summary>
    Public Class PathType
        Public FileName As String = ""
        Public FileNameAndPath As String = ""
    End Class

    Public Structure MillerElbowKFactorStruct
        Public RadiusRatio As Double
        Public KFactor As Double
    End Structure

    Public Structure TankCapGeometry
        Public Name As String
        Public VolumeFactor As Double
    End Structure

    ' Debugging and edition
    Public GeneralDebugFlag As gendebugEnum = gendebugEnum.gendebugNone
    Public EXE_Mode As Boolean = True
    Public IsPrerelease As Boolean
    Public PrereleaseTag As String = "ALPHA"
    Public DemoType As Integer
    Public ViewerVersion As Boolean
    Public ComplexityLevel As Integer
    Public AppLicenseNum As String = ""
    Public EnableHPTFeatures As Boolean
    Public AFTtoDevExprThemeNames As SortedDictionary(Of String, String)

    ' Names
    Public Const AppName As String = "Impulse"
    Public Const RENVEVIAAppName As String = "RENVEVIA Impulse"
    ''' <summary>
    ''' Unlike the constant above, this is a field: it starts equal to the constant's value and code
    ''' may assign another.
    ''' </summary>
    Public RENVEVIAAppNameVer As String = RENVEVIAAppName

    ' Features and licence state
    Public LimitRuns As Integer
    Public MeansCostDataAvailable As Boolean
    Public KBaseEnabled As Boolean
    Public GSCEnabled As Boolean, XTSEnabled As Boolean, APSEnabled As Boolean, ANSEnabled As Boolean
    Public SSLEnabled As Boolean, PFAEnabled As Boolean
    Public PulsePakMode As Boolean
    Public ProtectionMode As protectmodeEnum
    Public ProtectionModeGSC As protectmodeEnum, ProtectionModeSSL As protectmodeEnum, ProtectionModeXTS As protectmodeEnum
    Public ProtectionModeAPS As protectmodeEnum, ProtectionModeANS As protectmodeEnum, ProtectionModePFA As protectmodeEnum
    Public ChempakProtectionMode As protectmodeEnum
    Public XTSTotkenState As copyproStateEnum, GSCTotkenState As copyproStateEnum, SSLTotkenState As copyproStateEnum
    Public PFATotkenState As copyproStateEnum, APSTotkenState As copyproStateEnum, ANSTotkenState As copyproStateEnum

    ' Command line
    Public CLTestBatteryMode As Boolean
    Public StartedFromCommandLine As Boolean
    Public CLTestBatteryPath As String = ""

    ' Objects
    Public FormGlobalMesssage As Cancel_Form
    Public MillerElbowKFactorStructs() As MillerElbowKFactorStruct
    Public TankCapGeometries() As TankCapGeometry
    ''' <summary>
    ''' Declared without a value, so it starts at modelIsSaved, the zero value of ModelSaveFlagEnum.
    ''' </summary>
    Public ModelSavedFlag As ModelSaveFlagEnum
    Public AutoSaveObj As AutoSave
    Public AllJctTypeObj As JunctionCommon
    Public GeneralPipeDataObj As Pipe_Cls
    ''' <summary>
    ''' LoadStations and ShowProfile read PipeObj only from index 1 to MaxPipeIndex; the animation
    ''' buttons are enabled only when MaxPipeIndex is at least 1.
    ''' </summary>
    Public PipeObj() As Pipe_Cls
    Public JctObj() As JunctionCommon
    Public MaxPipeIndex As Integer, MaxJctIndex As Integer
    Public LanguageObj As Language
    ''' <summary>
    ''' Made once with the module; IsThereOutput opens it, counts its records and closes it again on
    ''' each call.
    ''' </summary>
    Public TransOutFile As New TransientOutputFile
    Public RENVEVIAHelp As RENVEVIAHelpClass
    Public ObjectBackup As BackupObjMgr
    Public DesignNotebookObj As DesignNotebook
    Public CrcTest As Checksum_Cls
    Public WorkspaceLabelsPref As New WorkspaceLabelsPrefType

    ' Forms
    Public FORMMDI As MDI_Form
    Public FORMMenus As MDI_Form
    Public FORMWorkspace As Workspace_Form
    Public FormBatchManager As BatchManager_Form
    Public BatchRunTypeSelected As BatchRunTypeEnum

    ' Project and limits
    Public MaxAllowedPipes As Integer
    Public MaxAllowedJcts As Integer
    Public ProjectName As String = ""
    Public ProjectPathName As String = ""
    Public ProjectDir As String = ""
    Public SettingOptimizationList As Boolean
    Public StartNodeColorLight As Color, StartNodeColorDark As Color
    Public EndNodeColorLight As Color, EndNodeColorDark As Color
    Public ChempakStatus As Integer
    Public LayoutRead As Boolean

    ' Files
    Public PathObj(20) As PathType
    Public HelpFilePath As String = ""
    Public UserData_FileName As String = ""
    Public NetworkAvailDBFileName As String = ""
    Public UserAvailDBFileName As String = ""
    Public DefInternalDBFile As String = ""
    Public INI_FileName As String = ""
    Public CustomToolbarFileName As String = ""
    Public INIFileNotFound As Boolean

End Module
