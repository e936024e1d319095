' The least the transient solver needs from pieces other work owns (pulsation: PFA_Mod; forces:
' Pipe_Mod's force sets; positive-displacement pump kinematics). These members do nothing here;
' the pulsation and force work replaces this file when it comes in.

''' <summary>Pulsation frequency analysis (the pulse a run applies).</summary>
Partial Public Module PFA_Mod
    ''' <summary>Applies the pulsation pulse to the model (pulsation work; nothing here).</summary>
    Friend Sub ApplyPulse(ByRef LocalPFAParams As ComponentData.PFAParamsStruct, ByVal PulseStep As Integer, ByVal Initialize As Boolean)
    End Sub

    ''' <summary>The cutoff frequency of a positive-displacement pump pulse (pulsation work; the pump's plunger frequency with its buffer here).</summary>
    Friend Function EstimateCutoffFrequency(ByVal NumberOfHeads As Single, ByVal RPM As Single, ByVal Buffer As Single) As Single
        Return NumberOfHeads * RPM / 60 * Math.Max(Buffer, 1)
    End Function
End Module

''' <summary>The pipes' force sets (force work; no force set is defined here).</summary>
Partial Public Module Pipe_Mod
    Public ForceSetManager As New ForceSetManagerPending

    Public Class ForceSetManagerPending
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
    Public Function GetMulticylinderVolumetricFlow_Liquid(Arrangement As Integer, NumHeads As Integer, DoubleActing As Boolean, RPM As Single,
                                                          CrankAngle As Double, BoreFeet As Double, HalfStrokeFeet As Single, RodLengthFeet As Single,
                                                          IsLoopConnection As Boolean, SuctionChamferAngle As Double, SuctionStartAngle As Double,
                                                          SuctionEndAngle As Double, Guess As Double, A1 As Double, A2 As Double, A3 As Double, A4 As Double, A5 As Double) As Double
        Throw New NotSupportedException("Positive-displacement pumps come with the pulsation work.")
    End Function

    Public Function GetPDPumpPeriodicFlowUsingAngle(jct As Integer, Suction As Boolean) As Double
        Throw New NotSupportedException("Positive-displacement pumps come with the pulsation work.")
    End Function
End Module
