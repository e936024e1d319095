''' <summary>
''' The slider-crank kinematics of a reciprocating (plunger) pump: each cylinder's piston sits
''' x(θ) = r(1 − cos θ) + l(1 − √(1 − (r/l)² sin² θ)) from top dead centre (crank radius r, rod
''' length l, crank angle θ in degrees, 0 at top dead centre). The head end draws in while its volume
''' grows (θ from 0 to 180°) and delivers while it shrinks (180° to 360°), each only while its valve
''' is open.
''' </summary>
Public Module Pump_Mod

    ''' <summary>The piston's distance from top dead centre (ft) at a crank angle (degrees).</summary>
    Public Function PistonPositionFeet(CrankAngle As Double, HalfStrokeFeet As Double, RodLengthFeet As Double) As Double
        Dim Theta = CrankAngle * Math.PI / 180
        Dim Ratio = HalfStrokeFeet / RodLengthFeet
        Return HalfStrokeFeet * (1 - Math.Cos(Theta)) + RodLengthFeet * (1 - Math.Sqrt(1 - (Ratio * Math.Sin(Theta)) ^ 2))
    End Function

    ''' <summary>The piston's velocity (ft/s, away from top dead centre) at a crank angle and speed.</summary>
    Private Function PistonVelocity(CrankAngle As Double, RPM As Double, HalfStrokeFeet As Double, RodLengthFeet As Double) As Double
        Dim Theta = CrankAngle * Math.PI / 180
        Dim Ratio = HalfStrokeFeet / RodLengthFeet
        Dim Omega = 2 * Math.PI * RPM / 60
        Return HalfStrokeFeet * Omega * (Math.Sin(Theta) + Ratio * Math.Sin(2 * Theta) / (2 * Math.Sqrt(1 - (Ratio * Math.Sin(Theta)) ^ 2)))
    End Function

    ''' <summary>
    ''' The crank angles (degrees) at which the valves of a liquid cylinder open and close. The
    ''' liquid must be compressed by the pressure rise before the discharge valve opens, and the
    ''' liquid left in the clearance must expand by it before the suction valve opens: by Δp/K of
    ''' the volume each holds (the full stroke and the clearance, or the clearance alone). The
    ''' suction valve closes at bottom dead centre (180°), the discharge valve at top dead centre
    ''' (360°). The stroke's half and the clearance (inches) are those of the cylinder; Density is
    ''' not needed for a liquid taken as of constant bulk modulus (psi).
    ''' </summary>
    Public Sub EstimateValveTimingCrankAngles(FullStrokeFeet As Single, HalfStrokeFeet As Single, RodLengthFeet As Single, PressureRisePsi As Single,
                                              ClearanceInches As Single, Density As Single, BulkModulus As Single, IsLoopConnection As Boolean,
                                              ByRef SuctionOpeningAngle As Double, ByRef SuctionClosingAngle As Double,
                                              ByRef DischargeOpeningAngle As Double, ByRef DischargeClosingAngle As Double)
        Dim ClearanceFeet = ClearanceInches / 12.0
        Dim Strain = If(BulkModulus > 0, Math.Max(PressureRisePsi, 0) / BulkModulus, 0)
        ' The piston travel that compresses (or re-expands) the liquid, as a length of cylinder.
        Dim CompressionTravel = Math.Min((FullStrokeFeet + ClearanceFeet) * Strain, FullStrokeFeet)
        Dim ExpansionTravel = Math.Min(ClearanceFeet * Strain, FullStrokeFeet)
        SuctionOpeningAngle = AngleAtTravel(ExpansionTravel, 0, HalfStrokeFeet, RodLengthFeet)
        SuctionClosingAngle = 180
        DischargeOpeningAngle = AngleAtTravel(CompressionTravel, 180, HalfStrokeFeet, RodLengthFeet)
        DischargeClosingAngle = 360
    End Sub

    ''' <summary>
    ''' The crank angle past From (0: top dead centre, the piston going out; 180: bottom dead centre,
    ''' the piston coming back) at which the piston has moved Travel (ft), by bisection.
    ''' </summary>
    Private Function AngleAtTravel(Travel As Double, From As Double, HalfStrokeFeet As Double, RodLengthFeet As Double) As Double
        Dim Start = PistonPositionFeet(From, HalfStrokeFeet, RodLengthFeet)
        Dim Low = From, High = From + 180
        For i = 1 To 60
            Dim Middle = (Low + High) / 2
            If Math.Abs(PistonPositionFeet(Middle, HalfStrokeFeet, RodLengthFeet) - Start) < Travel Then Low = Middle Else High = Middle
        Next
        Return (Low + High) / 2
    End Function

    ''' <summary>Whether Angle lies on the arc from Opening to Closing (degrees, taken modulo 360).</summary>
    Private Function ValveOpen(Angle As Double, Opening As Double, Closing As Double) As Boolean
        Dim Span = Mod360(Closing - Opening)
        If Span = 0 AndAlso Closing <> Opening Then Span = 360
        Return Mod360(Angle - Opening) <= Span
    End Function

    Private Function Mod360(Angle As Double) As Double
        Dim Result = Angle Mod 360
        Return If(Result < 0, Result + 360, Result)
    End Function

    ''' <summary>
    ''' The volumetric flow (ft³/s) of a pump of NumHeads cylinders, their cranks evenly spaced
    ''' (360°/NumHeads apart), at crank angle CrankAngle (degrees) and speed RPM: with Suction the flow
    ''' drawn in, else the flow delivered. Each cylinder's head end draws in while its suction valve
    ''' is open (HeadSuctionOpening to HeadSuctionClosing) and delivers while its discharge valve is
    ''' open (HeadDischargeOpening to HeadDischargeClosing); a double-acting cylinder's crank end, of
    ''' the bore's area less the rod's, does the same half a turn later with its own angles
    ''' (CrankSuctionOpening ... in its own frame).
    ''' </summary>
    Public Function GetMulticylinderVolumetricFlow_Liquid(Arrangement As Pump.cylinderArrangement, NumHeads As Integer, DoubleActing As Boolean, RPM As Single,
                                                          CrankAngle As Double, BoreFeet As Double, HalfStrokeFeet As Single, RodLengthFeet As Single,
                                                          Suction As Boolean,
                                                          HeadSuctionOpening As Double, HeadSuctionClosing As Double, HeadDischargeOpening As Double, HeadDischargeClosing As Double,
                                                          CrankSuctionOpening As Double, CrankSuctionClosing As Double, CrankDischargeOpening As Double, CrankDischargeClosing As Double,
                                                          RodDiameterFeet As Double) As Double
        Dim HeadArea = Math.PI / 4 * BoreFeet ^ 2
        Dim CrankArea = HeadArea - Math.PI / 4 * RodDiameterFeet ^ 2
        Dim Flow As Double
        For Cylinder = 0 To NumHeads - 1
            Dim Angle = Mod360(CrankAngle + Cylinder * 360.0 / NumHeads)
            Flow += ChamberFlow(Angle, RPM, HalfStrokeFeet, RodLengthFeet, HeadArea, Suction, HeadSuctionOpening, HeadSuctionClosing, HeadDischargeOpening, HeadDischargeClosing)
            If DoubleActing Then
                Flow += ChamberFlow(Mod360(Angle + 180), RPM, HalfStrokeFeet, RodLengthFeet, CrankArea, Suction, CrankSuctionOpening, CrankSuctionClosing, CrankDischargeOpening, CrankDischargeClosing)
            End If
        Next
        Return Flow
    End Function

    ''' <summary>One chamber's flow in (Suction) or out at an angle of its own frame.</summary>
    Private Function ChamberFlow(Angle As Double, RPM As Double, HalfStrokeFeet As Double, RodLengthFeet As Double, Area As Double, Suction As Boolean,
                                 SuctionOpening As Double, SuctionClosing As Double, DischargeOpening As Double, DischargeClosing As Double) As Double
        ' The chamber grows while the piston moves away from top dead centre.
        Dim Growth = Area * PistonVelocity(Angle, RPM, HalfStrokeFeet, RodLengthFeet)
        If Suction Then
            If Growth > 0 AndAlso ValveOpen(Angle, SuctionOpening, SuctionClosing) Then Return Growth
        Else
            If Growth < 0 AndAlso ValveOpen(Angle, DischargeOpening, DischargeClosing) Then Return -Growth
        End If
        Return 0
    End Function

End Module

''' <summary>How a pump's cylinders are arranged around the crank.</summary>
Partial Public Class Pump
    Public Enum cylinderArrangement
        Radial
    End Enum
End Class
