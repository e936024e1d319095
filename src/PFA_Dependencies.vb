' What PFA_Mod's result functions call (the frequency spectra, the API 674 check, the PFA panel of
' the graph window, the reciprocating pump's cycle) and that the program does not have yet: the
' transient output file's readers, the message list, the graph window's controls, the solver's
' stored pressures and the pump's slider-crank physics. Declared here only so that PFA_Mod
' compiles; every member that would have to do work says so by throwing. The results come with
' their own issue, which replaces this file.

Friend Module PFA_Dependencies
    Friend Const NotBuiltYet As String = "The results of the pulsation frequency analysis are not built yet."
End Module

Partial Public Module ComponentData

    Partial Public Class ParameterDataType
        Public SIDefault As Boolean
    End Class

End Module

Partial Public Module Units_Mod

    Public Function Convert_From_lbf(Units As String) As Double
        Throw New NotSupportedException(NotBuiltYet)
    End Function

End Module

Partial Public Class Pipe_Cls

    Public PFAMaxPercentOfAPILimit As Single

End Class

Partial Public Class RawDataSet

    ''' <summary>
    ''' Would build the table's copy in the solver's units for the transient run. The solver is not
    ''' in the program yet, so nothing reads such a copy and none is made.
    ''' </summary>
    Public Sub SetupArraysInSolverUnits(Arg1 As Integer, Arg2 As Integer, Arg3 As Integer, Flag As Boolean, Arg4 As Integer)
    End Sub

End Class

Partial Public Module Pipe_Mod

    Public ForceSetManager As New ForceSetManagerType

    ''' <summary>The model's force sets.</summary>
    Partial Public Class ForceSetManagerType
        Default Public ReadOnly Property Item(Index As Integer) As ForceSet
            Get
                Throw New NotSupportedException(NotBuiltYet)
            End Get
        End Property

        Public Function GetForceSetIndexFromID(ID As Integer) As Integer
            Throw New NotSupportedException(NotBuiltYet)
        End Function
    End Class

    Public Class ForceSet
        Public ForceSetName As String
    End Class

End Module

Partial Public Class TransientOutputFile

    Public Sub GetRangeForceValues(ByRef StartIndex As Integer, IncludeMomentum As Boolean, IncludeFriction As Boolean, ForceSetID As Integer, ByRef Values() As Single,
                                   StartTime As Single, StopTime As Single, Flag As Boolean, Progress As Object)
        Throw New NotSupportedException(NotBuiltYet)
    End Sub

End Class
