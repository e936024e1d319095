Imports System.Globalization

Partial Public Module CommonControls

    ' The suffix of the name of the icon that marks an input as undefined, beside the input.
    Private Const UndefinedIconSuffix As String = "_UndefinedIcon"
    Private UndefinedIconImage As Bitmap

    ''' <summary>Whether an input box holds a number (in the user's culture); blank is not.</summary>
    Public Function ControlDefined(Ctrl As Control) As Boolean
        Dim Value As Double
        Return Ctrl IsNot Nothing AndAlso Double.TryParse(If(Ctrl.Text, "").Trim, NumberStyles.Float, CultureInfo.CurrentCulture, Value)
    End Function

    ''' <summary>
    ''' Marks an input as undefined with a red icon beside it (at the side Direction points to),
    ''' which shows Message as its tip when given.
    ''' </summary>
    Public Sub ShowControlUndefinedIcon(Ctrl As Control, Optional Direction As ArrowDirection = ArrowDirection.Right, Optional Tip As ToolTip = Nothing, Optional Message As String = "")
        If Ctrl Is Nothing OrElse Ctrl.Parent Is Nothing Then Exit Sub
        Dim Icon = UndefinedIcon(Ctrl)
        If Icon Is Nothing Then
            Icon = New PictureBox With {.Name = Ctrl.Name & UndefinedIconSuffix, .Size = New Size(16, 16), .Image = GetUndefinedIconImage(), .SizeMode = PictureBoxSizeMode.CenterImage}
            Ctrl.Parent.Controls.Add(Icon)
        End If
        Select Case Direction
            Case ArrowDirection.Left : Icon.Location = New Point(Ctrl.Left - 18, Ctrl.Top + (Ctrl.Height - 16) \ 2)
            Case ArrowDirection.Up : Icon.Location = New Point(Ctrl.Left + (Ctrl.Width - 16) \ 2, Ctrl.Top - 18)
            Case ArrowDirection.Down : Icon.Location = New Point(Ctrl.Left + (Ctrl.Width - 16) \ 2, Ctrl.Bottom + 2)
            Case Else : Icon.Location = New Point(Ctrl.Right + 2, Ctrl.Top + (Ctrl.Height - 16) \ 2)
        End Select
        If Tip IsNot Nothing AndAlso Not String.IsNullOrEmpty(Message) Then
            Tip.SetToolTip(Icon, Message)
            Tip.SetToolTip(Ctrl, Message)
        End If
        Icon.Visible = True
        Icon.BringToFront()
    End Sub

    ''' <summary>Takes away the undefined icon (and its tip) that ShowControlUndefinedIcon put beside an input.</summary>
    Public Sub HideControlUndefinedIcon(Ctrl As Control)
        Dim Icon = UndefinedIcon(Ctrl)
        If Icon Is Nothing Then Exit Sub
        Icon.Visible = False
        For Each Tip In FindToolTips(Ctrl)
            Tip.SetToolTip(Icon, Nothing)
            Tip.SetToolTip(Ctrl, Nothing)
        Next
    End Sub

    ''' <summary>The undefined icon beside an input; Nothing when none was ever shown.</summary>
    Public Function UndefinedIcon(Ctrl As Control) As PictureBox
        If Ctrl Is Nothing OrElse Ctrl.Parent Is Nothing Then Return Nothing
        Return TryCast(Ctrl.Parent.Controls(Ctrl.Name & UndefinedIconSuffix), PictureBox)
    End Function

    ' The tool tips of the user control or form that holds the input.
    Private Function FindToolTips(Ctrl As Control) As IEnumerable(Of ToolTip)
        Dim Owner = Ctrl
        Do While Owner IsNot Nothing AndAlso Not (TypeOf Owner Is UserControl OrElse TypeOf Owner Is Form)
            Owner = Owner.Parent
        Loop
        If Owner Is Nothing Then Return Enumerable.Empty(Of ToolTip)
        Return Owner.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic).
            Where(Function(f) f.FieldType Is GetType(ToolTip)).Select(Function(f) TryCast(f.GetValue(Owner), ToolTip)).Where(Function(t) t IsNot Nothing).ToList
    End Function

    ' A red disc with a white "!", 16 x 16.
    Private Function GetUndefinedIconImage() As Bitmap
        If UndefinedIconImage Is Nothing Then
            UndefinedIconImage = New Bitmap(16, 16)
            Using G = System.Drawing.Graphics.FromImage(UndefinedIconImage), F As New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold, GraphicsUnit.Pixel)
                G.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                G.FillEllipse(Brushes.Red, 1, 1, 14, 14)
                Using Format As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                    G.DrawString("!", F, Brushes.White, New RectangleF(0, 0, 16, 16), Format)
                End Using
            End Using
        End If
        Return UndefinedIconImage
    End Function

    ''' <summary>
    ''' Lets the user type in a box (Enable) or not. A box that is not enabled is made read-only
    ''' instead when ReadOnlyWhenDisabled is set, so its value stays legible; HideIconWhenDisabled
    ''' takes away its undefined icon.
    ''' </summary>
    Public Sub EnableTextBox(Box As TextBox, Optional Enable As Boolean = False, Optional ReadOnlyWhenDisabled As Boolean = False, Optional HideIconWhenDisabled As Boolean = False)
        If Enable Then
            Box.Enabled = True
            Box.ReadOnly = False
            Box.BackColor = SystemColors.Window
        Else
            Box.Enabled = ReadOnlyWhenDisabled
            Box.ReadOnly = True
            Box.BackColor = SystemColors.Control
            If HideIconWhenDisabled Then HideControlUndefinedIcon(Box)
        End If
    End Sub

    Public Sub SetCheckBox(Box As CheckBox, Value As Boolean)
        Box.Checked = Value
    End Sub

    ''' <summary>Chooses the entry of a combo box with this text (any case); False when there is none.</summary>
    Public Function Change_ComboBox_ListIndex(Combo As ComboBox, Text As String) As Boolean
        For i = 0 To Combo.Items.Count - 1
            If String.Equals(Combo.GetItemText(Combo.Items(i)), Text, StringComparison.OrdinalIgnoreCase) Then
                Combo.SelectedIndex = i
                Return True
            End If
        Next
        Return False
    End Function

End Module
