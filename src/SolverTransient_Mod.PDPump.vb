Partial Module SolverTransient_Mod

    ''' <summary>
    ''' The flow a positive-displacement (reciprocating) pump of the junction delivers at the step
    ''' being solved, per pump, in its DesignFlowHeadUnits (a volumetric flow for PumpType 1, a mass
    ''' flow for 2): the slider-crank delivery of its cylinders (Pump_Mod) at the crank angle one
    ''' step on from the pump's, at PD_SpeedRPM times the solver's speed. The valves open as
    ''' Pump_Mod.EstimateValveTimingCrankAngles gives for the liquid of the discharge pipe and the
    ''' pump's steady pressure rise. With UpdateAngle (a pass the solver keeps) the pump's crank
    ''' angle moves on to that angle.
    ''' </summary>
    Public Function GetPDPumpPeriodicFlowUsingAngle(jct As Integer, UpdateAngle As Boolean) As Double
        With JctObj(jct).JPump
            Dim RPM = .PD_SpeedRPM * .SpeedSolver
            Dim Angle = (.TransientCylinderCrankAngle + 360.0 / 60 * RPM * DeltaTime) Mod 360
            If UpdateAngle Then .TransientCylinderCrankAngle = Angle

            Dim Up = JctObj(jct).GetUpstreamPipeIndex, Down = JctObj(jct).GetDownstreamPipeIndex
            Dim Discharge = PipeObj(Down)
            Dim PressureRise = Discharge.OutputPressureStagIn - If(Up > 0, PipeObj(Up).OutputPressureStagOut, JctObj(jct).OutputPressureStag)
            Dim SuctionOpening, SuctionClosing, DischargeOpening, DischargeClosing As Double
            Pump_Mod.EstimateValveTimingCrankAngles(CSng(.PD_StrokeFeet), CSng(.PD_StrokeFeet / 2), CSng(.PD_RodLengthFeet), CSng(PressureRise), 0,
                                                    CSng(Discharge.rho), Discharge.bulkMod, False,
                                                    SuctionOpening, SuctionClosing, DischargeOpening, DischargeClosing)
            Dim FlowCFS = Pump_Mod.GetMulticylinderVolumetricFlow_Liquid(
                .PD_CylinderArrangement, .PD_NumHeads, .PD_CylindersAreDoubleActing <> 0, RPM, Angle,
                .PD_BoreFeet, .PD_StrokeFeet / 2, .PD_RodLengthFeet, False,
                SuctionOpening, SuctionClosing, DischargeOpening, DischargeClosing,
                SuctionOpening, SuctionClosing, DischargeOpening, DischargeClosing,
                .PD_RodDiameterFeet)
            If .PumpType = 1 Then Return FlowCFS / Units_Mod.Convert_To_CFS(.DesignFlowHeadUnits)
            Return FlowCFS * Discharge.rho / Units_Mod.Convert_To_lbm_s(.DesignFlowHeadUnits, -1, -1)
        End With
    End Function

End Module
