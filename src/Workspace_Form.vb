''' <summary>The workspace window: the project's pipes and junctions, listed.</summary>
Public Class Workspace_Form
    Inherits Form

    Public ReadOnly LST_Model As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}

    Public Sub New()
        Text = "Workspace"
        Size = New Size(700, 500)
        Controls.Add(LST_Model)
    End Sub

    ''' <summary>Lists the model's pipes and junctions.</summary>
    Public Sub RefreshModel()
        Text = $"Workspace - {ProjectName}"
        LST_Model.Items.Clear()
        LST_Model.Items.Add($"Project: {ProjectName}")
        For i = 1 To MaxPipeIndex
            With PipeObj(i)
                LST_Model.Items.Add($"Pipe {.Number} {.Name}: junction {JctObj(.UpstreamJctIndex).Number} to {JctObj(.DownstreamJctIndex).Number}")
            End With
        Next
        For i = 1 To MaxJctIndex
            LST_Model.Items.Add($"Junction {JctObj(i).Number} {JctObj(i).Name} ({JunctionTypeText(JctObj(i).JctType)})")
        Next
    End Sub

    ' The workspace stays while the program runs; closing it only hides it.
    Private Sub Workspace_Form_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        End If
    End Sub
End Class
