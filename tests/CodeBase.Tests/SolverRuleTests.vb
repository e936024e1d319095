''' <summary>Rules the transient solver's junctions and messages rest on.</summary>
Public Class SolverRuleTests

    <Fact>
    Public Sub AnAirValvesFlowIsContinuousAcrossItsZonesAndSonicAtTheCriticalRatio()
        ProgramProcess.Run(GetType(SolverRuleTests), NameOf(AirValveFlow))
    End Sub

    ''' <summary>
    ''' Air at 14.696 psia and 70 °F through CdA 0.05 ft²: choked inflow is
    ''' CdA p √(k g / (R T)) (2 / (k + 1))^((k+1)/(2(k−1))) = 2.445 lbm/s below r = 0.5283; the
    ''' subsonic formulas meet the sonic ones at the critical ratios, in and out.
    ''' </summary>
    Public Shared Sub AirValveFlow()
        SystemData = New SystemDataType With {.Temperature = 70, .TemperatureUnits = "deg. F"}
        Dim Valve As New AirValve With {.CdAInFt2 = 0.05, .CdAOutFt2 = 0.05}
        Valve.SetupTransientData(0)
        Assert.Equal(14.696, Valve.GasExternalPressurePSIA, 3)
        Assert.Equal(0.5283, Valve.PRatioCritical, 4)
        Assert.Equal(2.445, Valve.FlowSonicIn, 3)
        Dim r = Valve.PRatioCritical
        Assert.Equal(Valve.FlowSonicIn, Valve.CSubIn * Math.Sqrt(r ^ Valve.exp1 - r ^ Valve.exp2), 6)
        Dim ro = 1 / r
        Assert.Equal(Valve.CSonicOut * ro, Valve.CSubOut * ro * Math.Sqrt(ro ^ -Valve.exp1 - ro ^ -Valve.exp2), 6)
        ' The pocket's volume from its air: p V = m R T.
        Assert.Equal(53.34 * 529.67 / (144 * 14.696), Valve.CMult, 6)
        Assert.Equal(0, Valve.Zone)
    End Sub

    <Fact>
    Public Sub TanksStartAtTheirSteadyLevelAndGasAndMessagesNameTheirPlaces()
        ProgramProcess.Run(GetType(SolverRuleTests), NameOf(SteadyStartAndTexts))
    End Sub

    Public Shared Sub SteadyStartAndTexts()
        SystemData = New SystemDataType With {.Temperature = 70, .TemperatureUnits = "deg. F", .Density = 62.3, .DensityUnits = "lbm/ft3"}
        MaxPipeIndex = 0 : MaxJctIndex = 2
        ' A surge tank at 54.598 psia under the atmosphere stands 92.23 ft; a gas accumulator's gas
        ' is at its junction's pressure, P V^n kept.
        Dim Tank As New JunctionCommon With {.JctType = 24, .rho = 62.3, .OutputPressureStag = 54.598}
        Tank.JSurgeTank.SurfacePressureSolver = 14.696
        Tank.JSurgeTank.LiquidHeightFt = 3
        Dim Gas As New JunctionCommon With {.JctType = 22, .rho = 62.3, .OutputPressureStag = 56.615}
        Gas.JGasAccumulator.GasVolumeFt3 = 20
        Gas.JGasAccumulator.Polytropic = 1.2
        JctObj = {Nothing, Tank, Gas}
        PipeObj = {Nothing}
        Tank.SetupTransientData(True)
        Gas.SetupTransientData(True)
        Assert.Equal(92.23, Tank.JSurgeTank.LiquidHeightFt, 2)
        Assert.Equal(56.615, Gas.JGasAccumulator.PressureGas, 3)
        Assert.Equal(56.615 * 20 ^ 1.2, Gas.JGasAccumulator.PV_N, 3)
        ' The texts fill their places in order; a result flagged as no number lies below any real one.
        Assert.Equal("at Pipe 1 (Main) Station 10 (Error = 2%)",
                     New Language(languageNames.English, True).GetLangString(LangGroupEnum.langgroupSYSTEM_CHECKS, "at Pipe xxxx Station yyyy (Error = zzzz)", "1 (Main)", "10", "2%"))
        Assert.True(GetSpecialOutputFlags(6, False) < GetSpecialOutputFlags(0, True))
        Assert.True(GetSpecialOutputFlags(0, True) < -1.0E+20)
    End Sub

End Class
