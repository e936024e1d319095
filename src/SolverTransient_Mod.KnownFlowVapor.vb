' Updates the pipe sections on either side of a known-flow junction when pressure there drops to
' the vapor pressure held in vp(1), so the vapor volume can be tracked. When there is no vapor and
' no low pressure, both adjacent sections get the OOON_VV marker. Otherwise each low-pressure side
' takes its flow from MP or MM at vp(1), and its vapor volume from the trapezoidal SumVol term. An
' existing pocket keeps growing from VVSecOld until it reaches zero, and then it collapses back to
' the junction flow FlowJct.
Option Strict Off
Option Explicit On

Imports DevExpress.XtraLayout.Customization
Imports CodeBase.MathR
Imports DevExpress.XtraEditors
Imports Microsoft.VisualBasic.Compatibility
Imports System.Windows.Forms

Partial Module SolverTransient_Mod

    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '   Calculates pressure and flow rates at a known flow junction in order that vapor/gases can be recorded
    '   if necessary.
    Private Sub KnownFlowJctVaporCalculations(ByRef jct As Integer, ByRef FlowJct As Double, ByRef Up_Pipe As Integer, ByRef nSecUp As Long, ByRef Down_Pipe As Integer, ByRef nSecDown As Long)
        ' A pipe index of 0 means that side has no pipe, so every branch below checks for it
        ' before touching PipeObj.
        If (VaporExistsAtJct(jct, 0, False) = False) Then
            If (PressureLowerThanVaporPresAtJct(jct, 0) = False) Then 'Same thing for all flow conditions when vapor doesn't exist.
                If (Up_Pipe <> 0) Then GlobalDeclarations.PipeObj(Up_Pipe).VVSecNew(nSecUp) = OOON_VV
                If (Down_Pipe <> 0) Then GlobalDeclarations.PipeObj(Down_Pipe).VVSecNew(nSecDown) = OOON_VV
            Else
                If (Up_Pipe <> 0) Then
                    With GlobalDeclarations.PipeObj(Up_Pipe)
                        ' Each side is checked on its own, so one pipe can start a pocket while
                        ' the other side stays unchanged.
                        If (GetStaticPressure(Up_Pipe, nSecUp, .vp(1), False) < .vp(1)) Then
                            ' The new flow must be set before VVSecNew, because SumVol reads
                            ' FlowUpSecNew.
                            .FlowUpSecNew(nSecUp) = MP(.vp(1), Up_Pipe, nSecUp, True, 0)
                            .PStagSecNew(nSecUp) = GetStagnationPressure(.vp(1), Up_Pipe, nSecUp)
                            ' Half of DeltaTime times SumVol averages the old and new flows over
                            ' the step. For example, DeltaTime 0.01 and a SumVol result of 4 give
                            ' a new volume of 0.02.
                            .VVSecNew(nSecUp) = (0.5 * DeltaTime * SumVol(.FlowUpSecOld(nSecUp), .FlowUpSecNew(nSecUp), .FlowDnSecOld(nSecUp), .FlowDnSecNew(nSecUp), GlobalDeclarations.JctObj(jct).rho))
                        End If
                    End With
                End If
                If (Down_Pipe <> 0) Then
                    With GlobalDeclarations.PipeObj(Down_Pipe)
                        If (GetStaticPressure(Down_Pipe, nSecDown, .vp(1), False) < .vp(1)) Then
                            .FlowDnSecNew(nSecDown) = MM(.vp(1), Down_Pipe, nSecDown, True, 0)
                            .PStagSecNew(nSecDown) = GetStagnationPressure(.vp(1), Down_Pipe, nSecDown)
                            .VVSecNew(nSecDown) = (0.5 * DeltaTime * SumVol(.FlowUpSecOld(nSecDown), .FlowUpSecNew(nSecDown), .FlowDnSecOld(nSecDown), .FlowDnSecNew(nSecDown), GlobalDeclarations.JctObj(jct).rho))
                        End If
                    End With
                End If
            End If
        Else 'Vapor exists
            Dim UpVapor As Boolean = False
            Dim DownVapor As Boolean = False
            Dim UpIncomingVapor As Boolean = False
            Dim DownIncomingVapor As Boolean = False
            ' The incoming flags come from last step's volume only. They decide whether the code
            ' adds to an existing pocket or checks for a new one.
            If (Up_Pipe <> 0) Then UpIncomingVapor = PipeObj(Up_Pipe).VVSecOld(nSecUp, False) > 0
            If (Down_Pipe <> 0) Then DownIncomingVapor = PipeObj(Down_Pipe).VVSecOld(nSecDown, False) > 0
            'Upstream
            If (Up_Pipe <> 0) Then
                With GlobalDeclarations.PipeObj(Up_Pipe)
                    ' A new pocket is flagged only when no old volume exists, so the two flags
                    ' never both start the same update.
                    If ((GetStaticPressure(Up_Pipe, nSecUp, .vp(1), False) < .vp(1)) And (UpIncomingVapor = False)) Then UpVapor = True
                    If ((UpVapor = True) Or (UpIncomingVapor = True)) Then
                        .FlowUpSecNew(nSecUp) = MP(.vp(1), Up_Pipe, nSecUp, True, 0)
                        .PStagSecNew(nSecUp) = GetStagnationPressure(.vp(1), Up_Pipe, nSecUp)
                        ' Unlike the no-vapor branch, the increment is added to VVSecOld(nSecUp,
                        ' True), so the pocket volume builds up over the steps.
                        .VVSecNew(nSecUp) = .VVSecOld(nSecUp, True) + (0.5 * DeltaTime * SumVol(.FlowUpSecOld(nSecUp), .FlowUpSecNew(nSecUp), .FlowDnSecOld(nSecUp), .FlowDnSecNew(nSecUp), GlobalDeclarations.JctObj(jct).rho))
                    End If
                    'Vapor pocket is collapsing
                    If ((.VVSecNew(nSecUp) <= 0) And (UpIncomingVapor = True)) Then
                        ' A volume at or below zero ends the pocket. The section then goes back to
                        ' the OOON_VV marker and takes the prescribed junction flow.
                        .VVSecNew(nSecUp) = OOON_VV
                        .FlowUpSecNew(nSecUp) = FlowJct
                        .PStagSecNew(nSecUp) = PP(FlowJct, Up_Pipe, nSecUp)
                        ' If the pressure from PP is still below vp(1), the stagnation pressure is
                        ' held at the vapor-pressure value.
                        If (GetStaticPressure(Up_Pipe, nSecUp, .vp(1), False) < .vp(1)) Then .PStagSecNew(nSecUp) = GetStagnationPressure(.vp(1), Up_Pipe, nSecUp)
                    End If
                End With
            End If
            'Downstream
            If (Down_Pipe <> 0) Then
                With GlobalDeclarations.PipeObj(Down_Pipe)
                    ' The downstream side follows the upstream logic but uses MM, FlowDnSecNew
                    ' and, on collapse, PM.
                    If ((GetStaticPressure(Down_Pipe, nSecDown, .vp(1), False) < .vp(1)) And (DownIncomingVapor = False)) Then DownVapor = True
                    If ((DownVapor = True) Or (DownIncomingVapor = True)) Then
                        .FlowDnSecNew(nSecDown) = MM(.vp(1), Down_Pipe, nSecDown, True, 0)
                        .PStagSecNew(nSecDown) = GetStagnationPressure(.vp(1), Down_Pipe, nSecDown)
                        ' The increment is added to VVSecOld(nSecDown, True), in the same way as
                        ' the upstream side.
                        .VVSecNew(nSecDown) = .VVSecOld(nSecDown, True) + 0.5 * DeltaTime * SumVol(.FlowUpSecOld(nSecDown), .FlowUpSecNew(nSecDown), .FlowDnSecOld(nSecDown), .FlowDnSecNew(nSecDown), GlobalDeclarations.JctObj(jct).rho)
                    End If
                    'Vapor pocket is collapsing
                    If ((.VVSecNew(nSecDown) <= 0) And (DownIncomingVapor = True)) Then
                        .VVSecNew(nSecDown) = OOON_VV
                        .FlowDnSecNew(nSecDown) = FlowJct
                        ' After collapse the pressure comes from the fixed flow FlowJct through
                        ' PM. It is clamped below to the vp(1) stagnation value.
                        .PStagSecNew(nSecDown) = PM(FlowJct, Down_Pipe, nSecDown)
                        If (GetStaticPressure(Down_Pipe, nSecDown, .vp(1), False) < .vp(1)) Then .PStagSecNew(nSecDown) = GetStagnationPressure(.vp(1), Down_Pipe, nSecDown)
                    End If
                End With
            End If
        End If
    End Sub

End Module
