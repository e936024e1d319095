Imports FluidProperties
Imports LiquidKind = FluidProperties.LiquidCorrelations.PropertyKind

''' <summary>
''' The program's side of the fluid property libraries: the recent fluids, and the Chempak,
''' RefProp and steam-table calls, which the property library answers. Pressures are in psia and
''' temperatures in deg. R.
''' </summary>
Public Module FluidProperties_Mod

    Public Structure RecentFluidType
        Public Name As String
        Public FluidIR As Integer
        Public MassMoleFlag As Integer
        Public FluidString As String
    End Structure

    Public RecentFluidList(0) As RecentFluidType
    Public NumRecentFluids As Integer

    ''' <summary>Reads [RECENT FLUIDS]: "FluidN= name; IR; mass-mole flag; fluid data".</summary>
    Public Sub Read_INI_RecentFluids()
        Dim Values = ReadINISection("[RECENT FLUIDS]")
        NumRecentFluids = 0
        ReDim RecentFluidList(Values.Count)
        While Values.ContainsKey($"Fluid{NumRecentFluids + 1}")
            Dim Parts = Values($"Fluid{NumRecentFluids + 1}").Split(";"c)
            If Parts.Length < 4 Then Exit While
            NumRecentFluids += 1
            RecentFluidList(NumRecentFluids) = New RecentFluidType With {.Name = Parts(0).Trim, .FluidIR = CInteger(Parts(1)), .MassMoleFlag = CInteger(Parts(2)), .FluidString = Parts(3).Trim}
        End While
    End Sub

    Friend ChempakFluidName As String = ""

    ''' <summary>Sets up Chempak for the project's fluids (name and Chempak number of each).</summary>
    Public Sub ChempakInitialize(NumFluids As Integer, Phase As Integer, ParamArray Fluids() As Tuple(Of String, Integer))
        ChempakFluidName = If(Fluids.Length > 0, Fluids(0).Item1, "")
        ChempakStatus = If(LiquidCorrelations.Knows(ChempakFluidName), 1, 2)
    End Sub

    ''' <summary>
    ''' A steam-table property: Out (density, viscosity, bulk modulus or, with Temperature and
    ''' SaturatedLiquid given, the saturation pressure) from the two inputs. Region is 0 for liquid.
    ''' </summary>
    Public Function SteamCalcProp(In1 As stmcalcPropEnum, In2 As stmcalcPropEnum, Out As stmcalcPropEnum, Value1 As Double, Value2 As Double, ByRef Region As Integer, ShowErrors As Boolean, Phase As Integer) As Double
        If In2 = stmcalcPropEnum.stmcalcSaturatedLiquid Then
            Region = 0
            Return LiquidCorrelations.GetValue(LiquidKind.VaporPressure, Value1)
        End If
        Dim P = If(In1 = stmcalcPropEnum.stmcalcPressure, Value1, Value2)
        Dim T = If(In1 = stmcalcPropEnum.stmcalcTemperature, Value1, Value2)
        Region = LiquidRegion(P, T)
        Select Case Out
            Case stmcalcPropEnum.stmcalcDensity : Return LiquidCorrelations.GetValue(LiquidKind.Density, T)
            Case stmcalcPropEnum.stmcalcViscosity : Return LiquidCorrelations.GetValue(LiquidKind.Viscosity, T)
            Case Else : Return LiquidCorrelations.GetValue(LiquidKind.BulkModulus, T)
        End Select
    End Function

    ''' <summary>0 when the fluid is liquid at P (psia) and T (deg. R), 1 when P is below its vapour pressure.</summary>
    Friend Function LiquidRegion(P As Double, T As Double) As Integer
        Return If(P >= LiquidCorrelations.GetValue(LiquidKind.VaporPressure, T), 0, 1)
    End Function

    ''' <summary>The project fluid carries no solids unless the slurry module is on.</summary>
    Public Sub SetFluidSolidInfoOnReadin()
        If Not SSLEnabled Then FORMMDI.SlurryModulesAccess = slurrymodulesAccessEnum.slurrymodulesUnavailable
    End Sub

    ''' <summary>Heat transfer can be modelled when the fluid's properties vary with temperature.</summary>
    Public Function HTModel(FL As Fluid) As Boolean
        Return FL.DensityCoefs.Length > 1 OrElse LiquidCorrelations.Knows(FL.FluidName)
    End Function

    ''' <summary>True when the system's density, viscosity and bulk modulus are all set.</summary>
    Public Function IsFluidAllDefined() As Boolean
        With ComponentData.SystemData
            Return .Density > 0 AndAlso .Viscosity > 0 AndAlso .BulkModulus > 0
        End With
    End Function

End Module

''' <summary>The Chempak property calls: 2 density, 6 viscosity, 0 vapour pressure, 12 bulk modulus.</summary>
Public Module Chempak
    Public Function RENVEVIAGetChempakPropertyPT(Prop As Integer, P As Double, T As Double, X As Double, ByRef ErrorFlag As Integer, ByRef Region As Integer, ShowErrors As Boolean, Phase As Integer) As Double
        ErrorFlag = If(LiquidCorrelations.Knows(ChempakFluidName), 0, 1)
        If ErrorFlag <> 0 Then Return 0
        Region = LiquidRegion(P, T)
        Select Case Prop
            Case 2 : Return LiquidCorrelations.GetValue(LiquidKind.Density, T)
            Case 6 : Return LiquidCorrelations.GetValue(LiquidKind.Viscosity, T)
            Case 0 : Return LiquidCorrelations.GetValue(LiquidKind.VaporPressure, T)
            Case 12 : Return LiquidCorrelations.GetValue(LiquidKind.BulkModulus, T)
            Case Else
                ErrorFlag = 2
                Return 0
        End Select
    End Function
End Module

''' <summary>The RefProp property calls for the project fluid's composition.</summary>
Public Module RefProp
    Public Enum DynamicPropertyEnum
        Density
        Viscosity
        BulkModulus
    End Enum

    Private FluidName As String = ""

    ''' <summary>Takes the composition of project fluid Index + 1 for the calls that follow.</summary>
    Public Sub ConfigureProjectFluidCompositionArrays(Index As Integer)
        FluidName = ComponentData.SystemData.ProjectFluid(Index + 1).FluidName
    End Sub

    Public Function GetProperty_FromPT(Prop As DynamicPropertyEnum, P As Double, T As Double, Composition As Double(), Phase As Integer, ShowErrors As Boolean, Extrapolate As Boolean, Units As String) As Double
        If Not LiquidCorrelations.Knows(FluidName) Then Return 0
        Select Case Prop
            Case DynamicPropertyEnum.Density : Return LiquidCorrelations.GetValue(LiquidKind.Density, T)
            Case DynamicPropertyEnum.Viscosity : Return LiquidCorrelations.GetValue(LiquidKind.Viscosity, T)
            Case Else : Return LiquidCorrelations.GetValue(LiquidKind.BulkModulus, T)
        End Select
    End Function

    Public Function GetVaporPressure_FromT(T As Double, Composition As Double()) As Double
        Return If(LiquidCorrelations.Knows(FluidName), LiquidCorrelations.GetValue(LiquidKind.VaporPressure, T), 0)
    End Function
End Module
