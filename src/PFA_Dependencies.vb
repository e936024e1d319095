' What PFA_Mod calls that the program does not have yet: the model's force sets (their names, and
' their forces over the run in the output file), which GetForceVsFrequencyData reads. The model
' holds no force sets and the solver computes no forces, so these members say so by throwing.

Friend Module PFA_Dependencies
    Friend Const NotBuiltYet As String = "The model has no force sets."
End Module

Partial Public Module Units_Mod

    Public Function Convert_From_lbf(Units As String) As Double
        Throw New NotSupportedException(NotBuiltYet)
    End Function

End Module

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
