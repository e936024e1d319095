''' <summary>The information dialog as the pulsation checks use it: a list of lines under the header.</summary>
Partial Public Class General_Info_Form

    ''' <summary>Hides the Cancel button: the dialog only informs (it has no help page).</summary>
    Public Sub HideHelp()
        ShowData(0, 0, True)
    End Sub

    ''' <summary>Lists Lines in the dialog, one to a row. The other arguments are not used.</summary>
    Public Sub ShowDataWithList(Unused1 As Integer, Unused2 As Integer, Lines As List(Of String), Unused3 As Boolean, Unused4 As Boolean)
        LST_Info.Items.Clear()
        LST_Info.Items.AddRange(Lines.Cast(Of Object).ToArray)
    End Sub

End Class
