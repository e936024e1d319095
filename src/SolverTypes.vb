' Types the solver names only to reach their nested enums and helpers.

''' <summary>A pipe's partially full status.</summary>
Public Class Pipe
    Public Enum ePartialPipeStatus
        FlIPartiallyFull = 2
        Empty = 5
    End Enum
End Class

Partial Public Class Pipe_Cls
    Public Enum EndPointTypeEnum
        HighElevationIsEndPoint = 1
    End Enum
End Class

Partial Public Class JunctionCommon
    ''' <summary>The junction types as the event and solver code names them (the JctType codes).</summary>
    Public Enum JctTypeEnum
        BranchJct = 1
        TeeJct = 7
        CheckValveJct = 8
        jtBCPUMP = 17
        jtBCVALVE = 20
        JctTypeValve2 = 20
        FAVAD_HW_VALVE_FORCE_BALANCE_JCT_TYPE = 20
    End Enum

    Public Enum JctIndex
        PumpJct = 17
    End Enum

    ''' <summary>Whether workspace labels sit at their default place (a workspace setting).</summary>
    Public WSLabelDefaultLocation As Boolean
End Class

''' <summary>What all pumps share.</summary>
Public Class PumpCommon
    Public Enum TransWhatIfSpecialCondition
        [None] = 0
        PumpActive = 1
        KnownFlowRate = 2
        StaticHead = 3
    End Enum
End Class

Public Class SectionData
    Public Enum SolutionGridTypeEnum
        SCALARGRID = 1
    End Enum
End Class

Public Class TwoDArraySolverVariables
    Public Enum CurveFitType
        RawData = 0
    End Enum
End Class

''' <summary>The junction types as the map layer names them.</summary>
Public Class EGIS_MOC_Common
    Public Enum JunctionType
        SurgeTank = 24
    End Enum
    Public Enum SpecialCondition
        SpecialConditionSurgeTank_BlockMaxMinSteady = 7
    End Enum
End Class

''' <summary>The component codes the program counts junctions by (NumberOfComponentTypes).</summary>
Public Class ComponentDefinitions
    Public Const Pump As Integer = 17
End Class

''' <summary>Ordering of the model's objects.</summary>
Partial Public Module CommonSort
    Public Enum sortsetEnum
        sortsetAll = 0
    End Enum

    ''' <summary>The pipes (or junctions) sorted by number: Ptr(1..Count) gets their indexes.</summary>
    Public Sub SortedObjects(ObjType As objtypesEnum, SortSet As sortsetEnum, ByRef Count As Integer, ByRef Ptr() As Integer, Optional Reserved As Boolean = False)
        Dim List As IEnumerable(Of Integer)
        If ObjType = objtypesEnum.objtypePipe Then
            List = Enumerable.Range(1, MaxPipeIndex).OrderBy(Function(i) PipeObj(i).Number)
        Else
            List = Enumerable.Range(1, MaxJctIndex).OrderBy(Function(i) JctObj(i).Number)
        End If
        Count = List.Count
        Ptr = {0}.Concat(List).ToArray
    End Sub

    ''' <summary>Sorts Values(1..Count) descending or ascending.</summary>
    Public Sub Sort_Double_Array(ByRef Values() As Double, Count As Integer, Order As sortEnum)
        Array.Sort(Values, 1, Count)
        If Order = sortEnum.sortDescending Then Array.Reverse(Values, 1, Count)
    End Sub

End Module
