''' <summary>
''' The project's data objects and the user's preferences: system (fluid) data, preferred units,
''' workspace and general preferences, and the solution utilities.
''' </summary>
Partial Public Module ComponentData

    ''' <summary>Preferences kept in the INI's [GENERAL PREFERENCES] section.</summary>
    Partial Public Class GeneralPrefType
        Public ShowStartUpWindow As Boolean = True
        Public ShowActivateModulesStartup As Boolean = False
        Public ShowNewVersionWelcomeAtStartup As Boolean = False
    End Class

    ''' <summary>The system's working fluid and its properties.</summary>
    Partial Public Class SystemDataType
        Public DatabaseSource As Integer
        Public Temperature As Double, TemperatureUnits As String = "deg. F"
        Public Pressure As Double, PressureUnits As String = "psia"
        Public Density As Double, DensityUnits As String = "lbm/ft3"
        Public Viscosity As Double, ViscosityUnits As String = "lbm/sec-ft"
        Public VaporPressure As Double, VaporPressureUnits As String = "psia"
        Public BulkModulus As Double, BulkModulusUnits As String = "psia"
        Public FractionUnitsType As Integer
        Public NumberOfProjectFluids As Integer
        Public ProjectFluid() As Fluid = {Nothing}
        Public ChempakPhase As Integer
        Public VariableProperties As Integer
        Public HeatXferAvailable As Boolean
    End Class

    ''' <summary>The user's preferred units, by unit class.</summary>
    Partial Public Class ParameterDataType
        Public PreferredUnits(30) As String
    End Class

    ''' <summary>Workspace preferences; ColorArray holds the workspace colour table.</summary>
    Public Class WorkspacePrefType
        Public ColorArray(110) As Integer
        Public ColorKey As Integer = 50
    End Class

    Public Class SolutionUtilitiesDataType
        Public ParametricStudyManager As Parametric.Manager
    End Class

    ''' <summary>The transient run's settings.</summary>
    Partial Public Structure TransientControlStyle
        Public StartTimeSeconds As Single
        Public StopTimeSeconds As Single
    End Structure

    ''' <summary>The pipe sectioning's settings and result.</summary>
    Partial Public Structure SectioningProperties
        ''' <summary>The solver's time step, in seconds.</summary>
        Public TimeStep As Single
    End Structure

    ''' <summary>The pulsation frequency analysis settings.</summary>
    Partial Public Structure PFAParamsStruct
        Public PFAPulseLocationJctIndex As Integer
    End Structure

    Public TransientControl As TransientControlStyle
    Public SectioningData As SectioningProperties
    Public PFAParameters As PFAParamsStruct
    Public GeneralPref As New GeneralPrefType
    Public SystemData As SystemDataType
    Public ParameterData As ParameterDataType
    Public WorkspacePref As New WorkspacePrefType
    Public SolutionUtilitiesData As SolutionUtilitiesDataType
    Public NumberOfComponentTypes() As Integer

    ''' <summary>
    ''' Sets up the project data objects. The general preferences are read from the INI before
    ''' this runs, so they are kept.
    ''' </summary>
    Public Sub Initialize()
        SystemData = New SystemDataType
        ParameterData = New ParameterDataType
        SolutionUtilitiesData = New SolutionUtilitiesDataType
        ReDim NumberOfComponentTypes(29)
    End Sub

End Module
