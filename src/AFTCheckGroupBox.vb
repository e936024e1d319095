''' <summary>
''' A group box with a check box in its caption: the contents are enabled only while AFTChecked
''' is set; changing it raises CheckedChanged.
''' </summary>
Public Class AFTCheckGroupBox
    Inherits GroupBox

    Public Event CheckedChanged(sender As Object, e As EventArgs)

    Private ReadOnly CaptionCheckBox As New CheckBox With {.AutoSize = True, .Location = New Point(8, -1)}

    Public Sub New()
        Controls.Add(CaptionCheckBox)
        AddHandler CaptionCheckBox.CheckedChanged, Sub(s, e)
                                                       EnableContents()
                                                       RaiseEvent CheckedChanged(Me, e)
                                                   End Sub
        EnableContents()
    End Sub

    Public Property AFTChecked As Boolean
        Get
            Return CaptionCheckBox.Checked
        End Get
        Set(Value As Boolean)
            CaptionCheckBox.Checked = Value
        End Set
    End Property

    ''' <summary>The caption, shown as the check box's text.</summary>
    Public Overrides Property Text As String
        Get
            Return If(CaptionCheckBox Is Nothing, MyBase.Text, CaptionCheckBox.Text)
        End Get
        Set(Value As String)
            If CaptionCheckBox IsNot Nothing Then CaptionCheckBox.Text = Value
        End Set
    End Property

    Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
        MyBase.OnControlAdded(e)
        If e.Control IsNot CaptionCheckBox Then e.Control.Enabled = CaptionCheckBox.Checked
    End Sub

    Private Sub EnableContents()
        For Each Child As Control In Controls
            If Child IsNot CaptionCheckBox Then Child.Enabled = CaptionCheckBox.Checked
        Next
    End Sub

End Class
