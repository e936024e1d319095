''' <summary>Helpers shared by the program's forms and controls.</summary>
Partial Public Module CommonControls

    ''' <summary>Gives a form or a panel the program's standard font.</summary>
    Public Sub SetFonts(Ctrl As Control)
        Ctrl.Font = DevExpress.Utils.AppearanceObject.DefaultFont
    End Sub

    ''' <summary>Disposes a control's children and then the control.</summary>
    Public Sub DisposeControls(Ctl As Control)
        If Ctl Is Nothing OrElse Ctl.IsDisposed Then Exit Sub
        For Each Child As Control In Ctl.Controls.Cast(Of Control).ToList
            DisposeControls(Child)
        Next
        Ctl.Dispose()
    End Sub

End Module
