''' <summary>
''' A plain line chart drawn with GDI+: axes with rounded ticks, a grid, one line per series and a
''' legend. Points that are not finite (the limit curve's first point at 0 Hz, a response ratio
''' divided by a zero bin) are left out of the line and of the axis range.
''' </summary>
Public Class GraphChart
    Inherits Control

    ''' <summary>One line of the chart.</summary>
    Public Class Series
        Public Name As String
        ''' <summary>
        ''' X and Y pair by index; only the first min(X.Count, Y.Count) pairs are ranged or drawn.
        ''' </summary>
        Public X As New List(Of Double)
        Public Y As New List(Of Double)
        Public Color As Color = Color.Blue
        Public Dashed As Boolean
    End Class

    Public ReadOnly SeriesList As New List(Of Series)
    Public Title As String = ""
    Public XTitle As String = ""
    Public YTitle As String = ""
    ''' <summary>Fixed axis ranges; NaN lets the data set them.</summary>
    Public XMin As Double = Double.NaN, XMax As Double = Double.NaN, YMin As Double = Double.NaN, YMax As Double = Double.NaN

    ''' <summary>The colours the series take in turn.</summary>
    Public Shared ReadOnly Palette As Color() = {Color.Blue, Color.Red, Color.Green, Color.DarkOrange, Color.Purple, Color.Teal, Color.Brown, Color.Magenta}

    Public Sub New()
        ' Double buffering avoids flicker when the animation repaints each step; ResizeRedraw
        ' repaints on resize because the plot rectangle comes from Width and Height.
        DoubleBuffered = True
        ResizeRedraw = True
        BackColor = Color.White
    End Sub

    ''' <summary>Removes every series and title.</summary>
    Public Sub Clear()
        SeriesList.Clear()
        Title = "" : XTitle = "" : YTitle = ""
        XMin = Double.NaN : XMax = Double.NaN : YMin = Double.NaN : YMax = Double.NaN
        Invalidate()
    End Sub

    ''' <summary>Adds a series in the next colour of the palette and returns it.</summary>
    Public Function AddSeries(Name As String, X As IEnumerable(Of Double), Y As IEnumerable(Of Double), Optional Dashed As Boolean = False) As Series
        ' The colour cycles with the series count: the ninth series (count 8) takes Palette(0),
        ' blue, again.
        Dim S As New Series With {.Name = Name, .Dashed = Dashed, .Color = Palette(SeriesList.Count Mod Palette.Length)}
        S.X.AddRange(X)
        S.Y.AddRange(Y)
        SeriesList.Add(S)
        Invalidate()
        Return S
    End Function

    ''' <summary>The axis ranges the chart draws: the fixed ones, else those of the data within the fixed X range.</summary>
    Public Sub GetRanges(ByRef X0 As Double, ByRef X1 As Double, ByRef Y0 As Double, ByRef Y1 As Double)
        ' Inverted sentinels: if no finite point survives the filters they stay inverted and the
        ' checks below fall back to 0 to 1.
        X0 = Double.MaxValue : X1 = Double.MinValue : Y0 = Double.MaxValue : Y1 = Double.MinValue
        For Each S In SeriesList
            For i = 0 To Math.Min(S.X.Count, S.Y.Count) - 1
                Dim x = S.X(i), y = S.Y(i)
                If Not IsFinite(x) OrElse Not IsFinite(y) Then Continue For
                ' Points outside a fixed X range are skipped, so the Y range fits only the part of
                ' each line that is shown.
                If Not Double.IsNaN(XMin) AndAlso x < XMin Then Continue For
                If Not Double.IsNaN(XMax) AndAlso x > XMax Then Continue For
                X0 = Math.Min(X0, x) : X1 = Math.Max(X1, x)
                Y0 = Math.Min(Y0, y) : Y1 = Math.Max(Y1, y)
            Next
        Next
        If X0 > X1 Then X0 = 0 : X1 = 1
        If Y0 > Y1 Then Y0 = 0 : Y1 = 1
        If Not Double.IsNaN(XMin) Then X0 = XMin
        If Not Double.IsNaN(XMax) Then X1 = XMax
        If Not Double.IsNaN(YMin) Then Y0 = YMin
        If Not Double.IsNaN(YMax) Then Y1 = YMax
        If X1 <= X0 Then X1 = X0 + 1
        ' A flat line at 100 gives Y1 = 110 and then Y0 = 90; one at 0 gives -1 to 1. Y1 is set
        ' first because it reads the unchanged Y0.
        If Y1 <= Y0 Then Y1 = Y0 + Math.Max(1, Math.Abs(Y0) * 0.1) : Y0 -= Math.Max(1, Math.Abs(Y0) * 0.1)
    End Sub

    Private Shared Function IsFinite(Value As Double) As Boolean
        Return Not Double.IsNaN(Value) AndAlso Not Double.IsInfinity(Value)
    End Function

    ''' <summary>Tick spacing of 1, 2 or 5 times a power of ten giving about Count ticks over Span.</summary>
    Public Shared Function TickStep(Span As Double, Count As Integer) As Double
        ' Example: a span of 100 over 8 ticks gives Raw 12.5 and Power 10; 10 is below 12.5, so
        ' the step is 20. GetRanges keeps spans positive, so Raw is above 0 here.
        Dim Raw = Span / Math.Max(Count, 1)
        Dim Power = Math.Pow(10, Math.Floor(Math.Log10(Raw)))
        For Each Factor In {1.0, 2.0, 5.0, 10.0}
            If Factor * Power >= Raw Then Return Factor * Power
        Next
        Return 10 * Power
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim G = e.Graphics
        G.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim X0, X1, Y0, Y1 As Double
        GetRanges(X0, X1, Y0, Y1)
        ' Rounded out to whole ticks on the value axis.
        Dim YStep = TickStep(Y1 - Y0, 6)
        ' Only data-driven ends are rounded: Y from 3.2 to 47.9 gets step 10 and is drawn 0 to 50.
        ' X is not rounded, so its first tick is the first multiple of XStep at or above X0.
        If Double.IsNaN(YMin) Then Y0 = Math.Floor(Y0 / YStep) * YStep
        If Double.IsNaN(YMax) Then Y1 = Math.Ceiling(Y1 / YStep) * YStep
        Dim XStep = TickStep(X1 - X0, 8)

        ' Margins leave 70 px left for value labels, 30 above for the title, 20 right and 50 below
        ' for axis labels and title; each size is at least 10 px.
        Dim Plot As New Rectangle(70, 30, Math.Max(Width - 90, 10), Math.Max(Height - 80, 10))
        Dim Fx = Function(x As Double) CSng(Plot.Left + (x - X0) / (X1 - X0) * Plot.Width)
        Dim Fy = Function(y As Double) CSng(Plot.Bottom - (y - Y0) / (Y1 - Y0) * Plot.Height)

        Using GridPen As New Pen(Color.Gainsboro), AxisPen As New Pen(Color.Black), TextBrush As New SolidBrush(Color.Black)
            Dim Tick = Math.Ceiling(X0 / XStep) * XStep
            ' The small tolerance keeps the last tick when repeated addition of XStep lands a hair
            ' above X1.
            Do While Tick <= X1 + XStep * 0.001
                G.DrawLine(GridPen, Fx(Tick), Plot.Top, Fx(Tick), Plot.Bottom)
                ' Going through Single and "G5" trims noise from the repeated addition, so a tick
                ' like 0.30000000000000004 reads 0.3.
                Dim Label = CSng(Tick).ToString("G5")
                Dim Size = G.MeasureString(Label, Font)
                G.DrawString(Label, Font, TextBrush, Fx(Tick) - Size.Width / 2, Plot.Bottom + 3)
                Tick += XStep
            Loop
            Tick = Math.Ceiling(Y0 / YStep) * YStep
            Do While Tick <= Y1 + YStep * 0.001
                G.DrawLine(GridPen, Plot.Left, Fy(Tick), Plot.Right, Fy(Tick))
                Dim Label = CSng(Tick).ToString("G5")
                Dim Size = G.MeasureString(Label, Font)
                G.DrawString(Label, Font, TextBrush, Plot.Left - Size.Width - 3, Fy(Tick) - Size.Height / 2)
                Tick += YStep
            Loop
            G.DrawRectangle(AxisPen, Plot)
            If Title <> "" Then G.DrawString(Title, Font, TextBrush, Plot.Left, 8)
            If XTitle <> "" Then
                Dim Size = G.MeasureString(XTitle, Font)
                G.DrawString(XTitle, Font, TextBrush, Plot.Left + (Plot.Width - Size.Width) / 2, Plot.Bottom + 22)
            End If
            If YTitle <> "" Then
                ' Save and Restore keep the rotation from reaching later drawing; the origin moves
                ' to the left edge halfway down the plot, and -90 degrees makes the title read
                ' upward, centred there.
                Dim State = G.Save()
                G.TranslateTransform(4, Plot.Top + Plot.Height / 2.0F)
                G.RotateTransform(-90)
                Dim Size = G.MeasureString(YTitle, Font)
                G.DrawString(YTitle, Font, TextBrush, -Size.Width / 2, 0)
                G.Restore(State)
            End If

            ' The clip keeps lines that run past fixed ranges or clamped values from drawing over
            ' the axes, labels and margins.
            G.SetClip(Plot)
            For Each S In SeriesList
                Using LinePen As New Pen(S.Color, 1.5F)
                    If S.Dashed Then LinePen.DashStyle = Drawing2D.DashStyle.Dash
                    Dim Points As New List(Of PointF)
                    For i = 0 To Math.Min(S.X.Count, S.Y.Count) - 1
                        If IsFinite(S.X(i)) AndAlso IsFinite(S.Y(i)) Then
                            ' Values are clamped to one span beyond the range: with Y from 0 to 50
                            ' they are held between -50 and 100, outside the plot where the clip
                            ' hides them, with coordinates kept bounded.
                            Points.Add(New PointF(Fx(S.X(i)), Fy(Math.Max(Math.Min(S.Y(i), Y1 + (Y1 - Y0)), Y0 - (Y1 - Y0)))))
                        Else
                            ' A non-finite point ends the current line piece; the points gathered
                            ' so far are drawn and the next finite point starts a new piece.
                            DrawLine(G, LinePen, Points)
                            Points.Clear()
                        End If
                    Next
                    DrawLine(G, LinePen, Points)
                End Using
            Next
            G.ResetClip()

            ' Legend at the top right.
            Dim LegendY = Plot.Top + 4
            For Each S In SeriesList
                If String.IsNullOrEmpty(S.Name) Then Continue For
                Dim Size = G.MeasureString(S.Name, Font)
                ' Each entry right-aligns to its own text width: a 20 px sample line, a 4 px gap,
                ' then the name, ending 6 px inside the plot's right edge.
                Dim LegendX = Plot.Right - Size.Width - 30
                Using LinePen As New Pen(S.Color, 2)
                    If S.Dashed Then LinePen.DashStyle = Drawing2D.DashStyle.Dash
                    G.DrawLine(LinePen, LegendX, LegendY + Size.Height / 2, LegendX + 20, LegendY + Size.Height / 2)
                End Using
                G.DrawString(S.Name, Font, TextBrush, LegendX + 24, LegendY)
                LegendY += CInt(Size.Height) + 2
            Next
        End Using
    End Sub

    Private Shared Sub DrawLine(G As System.Drawing.Graphics, LinePen As System.Drawing.Pen, Points As List(Of PointF))
        ' DrawLines needs at least two points, so a lone finite point between gaps is not drawn.
        If Points.Count >= 2 Then G.DrawLines(LinePen, Points.ToArray)
    End Sub

End Class
