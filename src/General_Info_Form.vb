''' <summary>A dialog that lists lines of information under a header, with an OK button.</summary>
Public Class General_Info_Form
    Inherits Form

    Public ReadOnly LBL_Header As New Label With {.Dock = DockStyle.Top, .Height = 24, .TextAlign = ContentAlignment.MiddleLeft}
    Public ReadOnly LST_Data As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False, .HorizontalScrollbar = True}
    Public ReadOnly BTN_OK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
    Public ReadOnly BTN_Help As New Button With {.Text = "Help"}

    Public Sub New()
        Size = New Size(520, 300)
        FormBorderStyle = FormBorderStyle.SizableToolWindow
        Dim Buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34, .FlowDirection = FlowDirection.RightToLeft}
        Buttons.Controls.AddRange({BTN_OK, BTN_Help})
        Controls.Add(LST_Data)
        Controls.Add(LBL_Header)
        Controls.Add(Buttons)
        AcceptButton = BTN_OK
    End Sub

    ''' <summary>Hides the Help button (the dialog has no help page).</summary>
    Public Sub HideHelp()
        BTN_Help.Visible = False
    End Sub

    ''' <summary>Lists Lines in the dialog, one to a row. The other arguments are not used.</summary>
    Public Sub ShowDataWithList(Unused1 As Integer, Unused2 As Integer, Lines As List(Of String), Unused3 As Boolean, Unused4 As Boolean)
        LST_Data.Items.Clear()
        LST_Data.Items.AddRange(Lines.Cast(Of Object).ToArray)
    End Sub

End Class
