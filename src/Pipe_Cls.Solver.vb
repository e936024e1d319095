''' <summary>
''' A pipe as the transient solver sees it: its input (length, diameter, wave speed, elevations,
''' sections), the steady state it starts from (OutputFlowPipe, OutputPressureStagIn/Out) and, for
''' each section 0 to NSections, the old and new stagnation pressures (psia), the mass flows
''' (lbm/sec) at the section's upstream and downstream faces, the cavity volumes and the
''' characteristics C+ (cp, BP: Q = (cp - P) / BP) and C- (CM, BM: Q = (P - CM) / BM).
''' </summary>
Partial Public Class Pipe_Cls

    ''' <summary>Units conversion: lbm-ft/lbf-s2.</summary>
    Private Const Gc As Double = 32.174

    ' Input
    ''' <summary>Inner diameter (ft) by diaChangeEnum: the input and the one the solver uses (the input when not set).</summary>
    Public IDFeet() As Double = {0, 0}
    Public BeginElevation As Double, EndElevation As Double
    ''' <summary>Darcy friction factor, used when the steady flow is zero and no loss can be taken from the steady pressures.</summary>
    Public FrictionFactor As Double = 0.02
    Public Material As String = ""
    Public Size As String = ""
    Public RoughnessType As Integer
    Public PipeTransientFrictionModel As Integer
    Public FluidIndex As Integer = 1
    Public FluidTemperature As Double, FluidTemperatureUnits As String = "deg. F"
    Public ThermalCodeNum As Integer = 1
    Public JctConnectorLinkGroup As Integer
    Public ConnectorPressure As Double, ConnectorMassFlow As Double
    Public JctDnPipEstimate As Boolean
    Public PipeInWhichLeg As Integer
    Public PipeClosedBy As String = ""

    ' Steady state (solver units) the transient starts from
    ''' <summary>The steady mass flow (lbm/sec), positive from the upstream to the downstream junction.</summary>
    Public OutputFlowPipe As Double
    ''' <summary>The steady stagnation pressures (psia) at the pipe's inlet and outlet.</summary>
    Public OutputPressureStagIn As Double, OutputPressureStagOut As Double

    ' Fluid, set from the system's fluid when not given
    Public rho As Double
    Public mu As Double
    Private mvp() As Double = {0, 0}

    ' Partially full pipes and filling/draining (full pipes by default)
    Public PartialPipeStatus As Integer
    Public SupportsPartiallyFull As Boolean
    Public PartialFullPct As Double = -1
    Public PartialPipeEmptiedFlag As Boolean
    Public PartialPipeEmptiedTime As Double
    Public CurrentLiquidLevelStation As Integer
    Public EndPointHighElevation As Integer
    Public JctIndexHighElevation As Integer, JctIndexLowElevation As Integer
    Public PressureAtMovingBoundary As Double
    Public FillingDrainingInitialState As Integer
    Public FillingDrainingInitialInterfaceLocation_LengthFT As Double
    Public FillingDrainingGasUsesAmbientPressure As Boolean = True
    Public FillingDrainingGasUsesLiquidTemperature As Boolean = True
    Public FillingDrainingGasInitialUserSpecifiedPressure As Double, FillingDrainingGasInitialUserSpecifiedPressureUnits As String = "psia"
    Public FillingDrainingGasInitialUserSpecifiedTemperature As Double, FillingDrainingGasInitialUserSpecifiedTemperatureUnits As String = "deg. F"
    Public FillingDrainingInitialGasPressure_PSIA As Single
    Public FillingDrainingInitialGasTemperature_DEGR As Single
    ''' <summary>Section → position in the solver's list of gas bubbles, for the sections a bubble holds.</summary>
    Public Dictionary_GasBubbleIndexAtSection As New Dictionary(Of Integer, Integer)

    ' Solver constants
    ''' <summary>Wave impedance a / (g A) in psi per lbm/sec.</summary>
    Public BSolver As Double
    ''' <summary>Head (ft of the pipe's liquid) to pressure (psi).</summary>
    Public HToP As Double
    ''' <summary>The solver's wave speed (ft/s).</summary>
    Public B As Double

    ' Sections
    Public PInteriorNew() As Double, PInteriorOld() As Double
    ''' <summary>DGCM gas constant of each section: the free-gas volume at a pressure P is RTM / (P - vp).</summary>
    Public RTM() As Double
    Public PStagSecMax() As Double, PStagSecMin() As Double
    Public FlowUpSecMax() As Double, FlowUpSecMin() As Double
    Public FlowDnSecMax() As Double, FlowDnSecMin() As Double
    Public VVSecMax() As Double

    Public PStagSecOld() As Double
    Public FlowUpSecOld() As Double, FlowDnSecOld() As Double
    Public VVSecNew() As Double
    Private mVVSecOld() As Double
    Public cp() As Double, CM() As Double, BP() As Double, BM() As Double
    ''' <summary>The friction coefficient R of the reach that ends at section i (psi per (lbm/sec)²).</summary>
    Public RSec() As Double
    ''' <summary>The elevation (ft) of each section, and the rise (ft) from section i - 1 to i (0 at section 0).</summary>
    Public ZSec() As Double, dz() As Double

    ''' <summary>The section's one flow for the static pressure: the mean of its two faces.</summary>
    Public Function FlowSecNew(i As Long) As Double
        Return 0.5 * (FlowUpSecNew(i) + FlowDnSecNew(i))
    End Function

    ''' <summary>
    ''' The old cavity volume; a collapsed cavity is stored as -1. With NoNegative the volume is
    ''' never below zero, as the volume balances need.
    ''' </summary>
    Public Function VVSecOld(i As Long, Optional NoNegative As Boolean = False) As Double
        If NoNegative AndAlso mVVSecOld(i) < 0 Then Return 0
        Return mVVSecOld(i)
    End Function

    ' The accessor forms the solver also calls.
    Public Function get_PStagSecOld(i As Long) As Double
        Return PStagSecOld(i)
    End Function
    Public Function get_FlowUpSecOld(i As Long) As Double
        Return FlowUpSecOld(i)
    End Function
    Public Function get_FlowDnSecOld(i As Long) As Double
        Return FlowDnSecOld(i)
    End Function
    Public Function get_FlowSecNew(i As Long) As Double
        Return FlowSecNew(i)
    End Function
    Public Function get_VVSecNew(i As Long) As Double
        Return VVSecNew(i)
    End Function
    Public Function get_VVSecOld(i As Long, Optional NoNegative As Boolean = False) As Double
        Return VVSecOld(i, NoNegative)
    End Function
    Public Function get_cp(i As Long) As Double
        Return cp(i)
    End Function
    Public Function get_CM(i As Long) As Double
        Return CM(i)
    End Function
    Public Function get_BP(i As Long) As Double
        Return BP(i)
    End Function
    Public Function get_BM(i As Long) As Double
        Return BM(i)
    End Function
    Public Function get_RSec(i As Long) As Double
        Return RSec(i)
    End Function
    Public Function get_ZSec(i As Long) As Double
        Return ZSec(i)
    End Function
    Public Function get_dz(i As Long) As Double
        Return dz(i)
    End Function

    ''' <summary>The vapour pressure (psia) of the pipe's fluid by thermal code.</summary>
    Public Function vp(Code As Integer) As Double
        Return mvp(Math.Min(Math.Max(Code, 0), mvp.Length - 1))
    End Function

    Public ReadOnly Property PipeIndex As Integer
        Get
            If PipeObj IsNot Nothing Then Return Array.IndexOf(PipeObj, Me)
            Return 0
        End Get
    End Property

    Public ReadOnly Property NumLengthSegments As Integer
        Get
            Return 1
        End Get
    End Property

    ''' <summary>The elevation at the end of a length segment (one segment: the outlet).</summary>
    Public ReadOnly Property LengthSegmentEndElev(Segment As Integer) As Double
        Get
            Return EndElevation
        End Get
    End Property

    ''' <summary>The elevation at the pipe's inlet (1) or outlet (2).</summary>
    Public ReadOnly Property PipeElevationFeet(PipeEnd As Integer) As Double
        Get
            Return If(PipeEnd = 2, EndElevation, BeginElevation)
        End Get
    End Property

    ''' <summary>The junction at the inlet (1) or outlet (2).</summary>
    Public ReadOnly Property JctIndexAtPipeEnd(PipeEnd As Integer) As Integer
        Get
            Return If(PipeEnd = 2, DownstreamJctIndex, UpstreamJctIndex)
        End Get
    End Property

    ''' <summary>The inner diameter (ft) by diaChangeEnum.</summary>
    Public Function DiameterFeet(Dia As Integer) As Double
        If Dia = diaChangeEnum.diaSolverReduced AndAlso IDFeet.Length > 1 AndAlso IDFeet(1) > 0 Then Return IDFeet(1)
        Return IDFeet(0)
    End Function

    ''' <summary>The flow area (ft²) by diaChangeEnum.</summary>
    Public Function Area(Dia As Integer) As Double
        Return Math.PI / 4 * DiameterFeet(Dia) ^ 2
    End Function

    ''' <summary>"Pipe 3 (Name)": the number, after the word Pipe with WithType (callers write "Pipe " before it otherwise), and with ShowName the name in brackets.</summary>
    Public Function NumberAndName(Optional WithType As Boolean = True, Optional Style As Integer = 1, Optional ShowName As Boolean = True) As String
        Dim Text = If(WithType, "Pipe ", "") & Number
        If Not ShowName OrElse Name = "" Then Return Text
        Return Text & " (" & Name & ")"
    End Function

    ''' <summary>
    ''' Sets the pipe up for a run from its steady state: sections 0 to NSections with the steady
    ''' stagnation pressures, falling linearly by friction and elevation from inlet to outlet, and
    ''' the steady flow at every face (no cavities); the wave speed that fits the sectioning, B, AP,
    ''' HToP and each reach's friction R taken from the steady pressure drop, so that the steady
    ''' state is a steady solution of the characteristics. Then the first characteristics.
    ''' </summary>
    Public Sub SetupTransientData(ClearMessages As Boolean)
        Dim N = Math.Max(NSections, 1)
        NSections = N
        If IDFeet Is Nothing OrElse IDFeet.Length = 0 Then IDFeet = {0, 0}
        If IDFeet.Length < 2 Then ReDim Preserve IDFeet(1)
        If IDFeet(1) <= 0 Then IDFeet(1) = IDFeet(0)
        If rho <= 0 AndAlso SystemData IsNot Nothing Then rho = SystemData.Density * Units_Mod.Convert_To_lbm_ft3(SystemData.DensityUnits)
        If mu <= 0 AndAlso SystemData IsNot Nothing AndAlso SystemData.Viscosity > 0 Then mu = SystemData.Viscosity * Units_Mod.Convert_To_lbm_p_sec_ft(SystemData.ViscosityUnits)
        If SystemData IsNot Nothing Then
            Dim Pv = Units_Mod.ConvertPressure(SystemData.VaporPressure, SystemData.VaporPressureUnits, "psia")
            ReDim mvp(Math.Max(ThermalCodeNum, 1))
            For i As Integer = 0 To mvp.Length - 1
                mvp(i) = Pv
            Next
        End If

        Dim A = Area(diaChangeEnum.diaSolverReduced)
        Dim Dt As Double = SectioningData.TimeStep
        B = If(Dt > 0, LengthTotalFeet / (N * Dt), WaveSpeed)
        BSolver = B / (Gc * A * 144)
        AP = 1 / (2 * Gc * rho * A ^ 2 * 144)
        HToP = rho * SolveMod.G / (Gc * 144)

        ReDim PStagSecNew(N), PStagSecOld(N), FlowUpSecNew(N), FlowUpSecOld(N), FlowDnSecNew(N), FlowDnSecOld(N)
        ReDim VVSecNew(N), mVVSecOld(N), cp(N), CM(N), BP(N), BM(N), RSec(N), ZSec(N), dz(N)
        ReDim PInteriorNew(N), PInteriorOld(N), RTM(N)

        Dim Q = OutputFlowPipe
        Dim Rise = EndElevation - BeginElevation
        ' The friction drop of the whole pipe: the steady drop less the elevation's.
        Dim FrictionDrop = OutputPressureStagIn - OutputPressureStagOut - HToP * Rise
        Dim RTotal As Double
        If Math.Abs(Q) > 0.000001 Then
            RTotal = FrictionDrop / (Q * Math.Abs(Q))
        Else
            RTotal = FrictionFactor * LengthTotalFeet / (2 * Gc * rho * DiameterFeet(diaChangeEnum.diaSolverReduced) * A ^ 2 * 144)
        End If
        If RTotal < 0 Then RTotal = 0
        ' The gas model's free gas: each section holds the void fraction of its reach at the
        ' reference pressure, RTM = α0 A Δx (p0 - pv), so that its gas volume is RTM / (p - pv).
        Dim FreeGas As Double
        If TransientControl.CavitationModel = cavitationModelEnum.cavitationModelDGCM Then
            FreeGas = TransientControl.VoidFraction * A * LengthTotalFeet / N * Math.Max(TransientControl.VoidReferencePressurePSIA - vp(1), 0)
        End If
        For i As Integer = 0 To N
            ZSec(i) = BeginElevation + Rise * i / N
            If i > 0 Then
                dz(i) = ZSec(i) - ZSec(i - 1)
                RSec(i) = RTotal / N
            End If
            PStagSecNew(i) = OutputPressureStagIn - (FrictionDrop * i / N) - HToP * (ZSec(i) - BeginElevation)
            FlowUpSecNew(i) = Q
            FlowDnSecNew(i) = Q
            RTM(i) = FreeGas
            VVSecNew(i) = If(FreeGas > 0, FreeGas / Math.Max(PStagSecNew(i) - vp(1), 0.000001), 0)
            PInteriorNew(i) = PStagSecNew(i)
        Next
        ' The gas a filling or draining pipe starts with: at the ambient pressure of its inlet's
        ' elevation and the liquid's temperature unless the user gave its own.
        If FillingDrainingInitialState <> pipefillingPhaseEnum.pipefillingPhaseLiquid Then
            FillingDrainingInitialGasPressure_PSIA = CSng(If(FillingDrainingGasUsesAmbientPressure,
                GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, BeginElevation, 0),
                Units_Mod.ConvertPressure(FillingDrainingGasInitialUserSpecifiedPressure, FillingDrainingGasInitialUserSpecifiedPressureUnits, "psia")))
            FillingDrainingInitialGasTemperature_DEGR = CSng(If(FillingDrainingGasUsesLiquidTemperature,
                ConvertTemperature(SystemData.Temperature, SystemData.TemperatureUnits, "deg. R"),
                ConvertTemperature(FillingDrainingGasInitialUserSpecifiedTemperature, FillingDrainingGasInitialUserSpecifiedTemperatureUnits, "deg. R")))
        End If
        ResetMaxMinToStepZero()
        TransientUpdate()
    End Sub

    ''' <summary>
    ''' Ends a time step: the new values become the old ones, and each section's characteristics
    ''' are built from its old neighbours: C+ from section i - 1 (cp = P + B Q - HToP dz, BP = B +
    ''' R |Q|), C- from section i + 1 (CM = P - B Q + HToP dz, BM = B + R |Q|).
    ''' </summary>
    Public Sub TransientUpdate()
        Dim N = NSections
        Array.Copy(PStagSecNew, PStagSecOld, N + 1)
        Array.Copy(FlowUpSecNew, FlowUpSecOld, N + 1)
        Array.Copy(FlowDnSecNew, FlowDnSecOld, N + 1)
        Array.Copy(VVSecNew, mVVSecOld, N + 1)
        Array.Copy(PInteriorNew, PInteriorOld, N + 1)
        For i As Integer = 0 To N
            If i > 0 Then
                Dim Qa = FlowDnSecOld(i - 1)
                cp(i) = PStagSecOld(i - 1) + BSolver * Qa - HToP * dz(i)
                BP(i) = BSolver + RSec(i) * Math.Abs(Qa)
            End If
            If i < N Then
                Dim Qb = FlowUpSecOld(i + 1)
                CM(i) = PStagSecOld(i + 1) - BSolver * Qb + HToP * dz(i + 1)
                BM(i) = BSolver + RSec(i + 1) * Math.Abs(Qb)
            End If
        Next
    End Sub

    ''' <summary>Sets the characteristics of a zero-length connector pipe at both its ends.</summary>
    Public Sub SetCharacteristicConstants(CpValue As Double, CMValue As Double, BPValue As Double, BMValue As Double, Section As Integer, OtherSection As Integer)
        For Each i As Integer In {Section, OtherSection}
            If i >= 0 AndAlso i <= NSections Then
                cp(i) = CpValue : CM(i) = CMValue : BP(i) = BPValue : BM(i) = BMValue
            End If
        Next
    End Sub

    ''' <summary>The reach's friction coefficient R at section i for a flow (steady friction; the same for any flow).</summary>
    Public Function RSecCalc(Flow As Double, Section As Long, Optional Transient As Boolean = False) As Double
        Return RSec(Math.Max(Section, 1))
    End Function

    ''' <summary>Brunone's unsteady friction coefficient k* = √C* / 2, with Vardy's C* for the flow's Reynolds number.</summary>
    Public Function kBrunoneCalc(Flow As Double, Index As Integer) As Double
        Dim D = DiameterFeet(diaChangeEnum.diaSolverReduced)
        Dim Re = If(mu > 0, Math.Abs(Flow) * D / (Area(diaChangeEnum.diaSolverReduced) * mu), 0)
        Dim CStar = If(Re < 2320, 0.00476, 7.41 / Re ^ Math.Log10(14.3 / Re ^ 0.05))
        Return Math.Sqrt(CStar) / 2
    End Function

    ''' <summary>The max/min of every section start again from the current (step zero) values.</summary>
    Public Sub ResetMaxMinToStepZero()
        PStagSecMax = CType(PStagSecNew.Clone, Double()) : PStagSecMin = CType(PStagSecNew.Clone, Double())
        FlowUpSecMax = CType(FlowUpSecNew.Clone, Double()) : FlowUpSecMin = CType(FlowUpSecNew.Clone, Double())
        FlowDnSecMax = CType(FlowDnSecNew.Clone, Double()) : FlowDnSecMin = CType(FlowDnSecNew.Clone, Double())
        VVSecMax = CType(VVSecNew.Clone, Double())
    End Sub

    ''' <summary>Takes the new values into each section's max/min.</summary>
    Public Sub UpdateTransientMaxMin(CurrentTime As Single)
        For i As Integer = 0 To NSections
            PStagSecMax(i) = Math.Max(PStagSecMax(i), PStagSecNew(i)) : PStagSecMin(i) = Math.Min(PStagSecMin(i), PStagSecNew(i))
            FlowUpSecMax(i) = Math.Max(FlowUpSecMax(i), FlowUpSecNew(i)) : FlowUpSecMin(i) = Math.Min(FlowUpSecMin(i), FlowUpSecNew(i))
            FlowDnSecMax(i) = Math.Max(FlowDnSecMax(i), FlowDnSecNew(i)) : FlowDnSecMin(i) = Math.Min(FlowDnSecMin(i), FlowDnSecNew(i))
            VVSecMax(i) = Math.Max(VVSecMax(i), VVSecNew(i))
        Next
    End Sub

    ''' <summary>Refreshes the gas tracking: each section a gas bubble holds → the bubble's position in the solver's list.</summary>
    Public Sub FillingDraining_UpdateGasSectionTracking()
        Dictionary_GasBubbleIndexAtSection.Clear()
        Dim Me_Index = PipeIndex
        For b As Integer = 0 To SolverTransient_Mod.GasBubbleObject.Count - 1
            For Each Section As Integer In SolverTransient_Mod.GasBubbleObject(b).GetGasSectionListForPipe(Me_Index)
                Dictionary_GasBubbleIndexAtSection(Section) = b
            Next
        Next
    End Sub

End Class
