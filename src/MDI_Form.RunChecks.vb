''' <summary>The checks of the model before a transient run and of its results after it.</summary>
Partial Public Class MDI_Form

    ''' <summary>
    ''' The checks of the model that only a run can make, before it starts: pipes without
    ''' sections, control valves that cannot control, partially full pipes; and warnings on the
    ''' steady state (air valves below cracking, reciprocating pumps). A check that refuses the
    ''' model sets SolveMod.SolverError.
    ''' </summary>
    Friend Sub RunPreTransientChecks()
        SetOutputRows()
        SolverTransient_Mod.PipeTransientDataCheck()
        If SolveMod.SolverError <> SolveMod.SolverErrorEnum.NO_ERRORS Then Return
        SolverTransient_Mod.ControlValveFailureCheck()
        If SolveMod.SolverError <> SolveMod.SolverErrorEnum.NO_ERRORS Then Return
        If PipesSupportPartiallyFull Then SolverTransient_Mod.CheckPartialFullPipeSetup()
        If SolveMod.SolverError <> SolveMod.SolverErrorEnum.NO_ERRORS Then Return
        SolverTransient_Mod.ChkAirValveInitialConditions()
        SolverTransient_Mod.CheckReciprocatingPumps()
    End Sub

    ''' <summary>
    ''' The end-of-run checks on the output file and the state the run left: tanks drained or
    ''' overflowed, weirs overflowing, pipes emptied, cavitation where the model does not allow
    ''' it, air volumes, pumps' four-quadrant data, assigned flows without a profile, check valve
    ''' sizes, friction, and junctions with too many messages. Each adds its messages.
    ''' </summary>
    Friend Sub RunPostTransientChecks()
        SolverTransient_Mod.ChkSurgeTankEmpty()
        SolverTransient_Mod.ChkTankEmptyAndPipeElev()
        SolverTransient_Mod.CheckWeirOverflowTransient()
        If PipesSupportPartiallyFull Then SolverTransient_Mod.ChkPartialPipeEmpty()
        SolverTransient_Mod.ChkPumpFourQuadValid()
        SolverTransient_Mod.CheckPumpAsTurbineCavitation()
        SolverTransient_Mod.CheckAirValveCavitation()
        SolverTransient_Mod.CheckAirValveAirVolumeExceedsPipeVolume()
        SolverTransient_Mod.CheckInfinitePipeCavitation()
        SolverTransient_Mod.CheckAssignedFlowJcts()
        SolverTransient_Mod.CheckDrainedJunctions()
        SolverTransient_Mod.CheckPipeSizeValidForCheckValveType()
        SolverTransient_Mod.CheckSteadyResistance()
        SolverTransient_Mod.CheckForMaxMessages()
    End Sub

    ''' <summary>
    ''' The rows of the output's pipe and junction tables (the objects sorted by number), and the
    ''' model's junctions counted by type, with the lists of its pumps, tees and air valves.
    ''' </summary>
    Private Shared Sub SetOutputRows()
        SortedObjects(objtypesEnum.objtypePipe, sortsetEnum.sortsetAll, 0, PipeIndexFromRow)
        SortedObjects(objtypesEnum.objtypeJct, sortsetEnum.sortsetAll, 0, JctIndexFromRow)
        ReDim ComponentData.NumberOfComponentTypes(29)
        For j = 1 To MaxJctIndex
            If JctObj(j).JctType >= 0 AndAlso JctObj(j).JctType <= 29 Then ComponentData.NumberOfComponentTypes(JctObj(j).JctType) += 1
        Next
        Dim OfType = Function(T As Integer) Enumerable.Range(1, MaxJctIndex).Where(Function(j) JctObj(j).JctType = T).
                                                Select(Function(j) New JunctionOfType With {.JctIndex = j}).Prepend(Nothing).ToArray
        JctPump = OfType(ComponentData.JunctionTypeEnum.JctTypePump)
        JctTeeWye = OfType(ComponentData.JunctionTypeEnum.JctTypeTeeWye)
        JcAirtValve = OfType(ComponentData.JunctionTypeEnum.JctTypeAir)
    End Sub

End Class
