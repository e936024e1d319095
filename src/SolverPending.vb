' The least the transient solver needs from pieces other work owns (pulsation: PFA_Mod; forces:
' Pipe_Mod's force sets; positive-displacement pump kinematics). These members do nothing here;
' the pulsation and force work replaces this file when it comes in.

''' <summary>The pipes' force sets (force work; no force set is defined here).</summary>
Partial Public Module Pipe_Mod

    Partial Public Class ForceSetManagerType
        Public Sub SetAllForceSetFlowPaths()
        End Sub
    End Class

    Public Sub CalcForceOutputValuesForCurrentTimeStep(CurrentStep As Long, CurrentTime As Single)
    End Sub

    Public Sub FinalizeAllForceCalcs()
    End Sub
End Module

''' <summary>Positive-displacement pump kinematics (pulsation work).</summary>
Public Module PumpKinematicsPending
    Public Function GetPDPumpPeriodicFlowUsingAngle(jct As Integer, Suction As Boolean) As Double
        Throw New NotSupportedException("Positive-displacement pumps come with the pulsation work.")
    End Function
End Module
