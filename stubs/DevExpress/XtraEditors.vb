' Stand-in for DevExpress.XtraEditors: TextEdit (a text box whose shown text may differ from its
' value while it has no focus, with a numeric mask) and LabelControl (a label that draws <b>,
' <i>, <u>, <color=...> and </br> markup), on Windows Forms.
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Namespace DevExpress.XtraEditors.Controls
    Public Class CustomDisplayTextEventArgs
        Inherits EventArgs
        Public ReadOnly Property Value As Object
        Public Property DisplayText As String

        Public Sub New(value As Object, displayText As String)
            Me.Value = value
            Me.DisplayText = displayText
        End Sub
    End Class

    Public Enum BorderStyles
        [Default]
        NoBorder
        Simple
        Flat
        HotFlat
        UltraFlat
        Style3D
        Office2003
    End Enum
End Namespace

Namespace DevExpress.XtraEditors.Mask
    ''' <summary>The editor's mask, as key/value settings (MaskManagerType, MaskManagerSignature, mask).</summary>
    Public Class MaskSettings
        Private ReadOnly _values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub [Set](key As String, value As Object)
            _values(key) = value
        End Sub

        Public Function [Get](key As String) As Object
            Dim value As Object = Nothing
            _values.TryGetValue(key, value)
            Return value
        End Function

        ''' <summary>Whether a typed character is allowed; control keys always are.</summary>
        Friend Function Allows(c As Char) As Boolean
            If Char.IsControl(c) Then Return True
            If Not Equals([Get]("MaskManagerType"), GetType(DevExpress.Data.Mask.NumericMaskManager)) Then Return True
            If Char.IsDigit(c) Then Return True
            If c = "-"c Then Return True
            If String.Equals(CStr(If([Get]("mask"), "")), "d", StringComparison.OrdinalIgnoreCase) Then Return False
            Return c.ToString = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator OrElse c = "."c
        End Function
    End Class
End Namespace

Namespace DevExpress.XtraEditors.Repository
    Public Class RepositoryItemTextEdit
        Inherits RepositoryItem

        Friend Owner As TextEdit
        Private _readOnly As Boolean
        Public ReadOnly Property DisplayFormat As New DevExpress.Utils.FormatInfo
        Public ReadOnly Property MaskSettings As New DevExpress.XtraEditors.Mask.MaskSettings

        Public Property [ReadOnly] As Boolean
            Get
                Return _readOnly
            End Get
            Set(value As Boolean)
                _readOnly = value
                If Owner IsNot Nothing Then Owner.Box.ReadOnly = value
            End Set
        End Property
    End Class
End Namespace

Namespace DevExpress.XtraEditors

    Public Enum LabelAutoSizeMode
        [Default]
        None
        Horizontal
        Vertical
    End Enum

    ''' <summary>
    ''' A one-line editor. Text and EditValue are the value; while the editor has no focus it shows
    ''' the display text (DisplayFormat, then CustomDisplayText), and while it has focus the value.
    ''' </summary>
    Public Class TextEdit
        Inherits Control

        Friend ReadOnly Box As New TextBox With {.Dock = DockStyle.Fill}
        Private _value As String = ""
        Private _showing As Boolean
        Public ReadOnly Property Properties As New Repository.RepositoryItemTextEdit
        Public Event CustomDisplayText As EventHandler(Of Controls.CustomDisplayTextEventArgs)

        Public Sub New()
            Properties.Owner = Me
            Properties.Appearance.Owner = Box
            Controls.Add(Box)
            AddHandler Box.TextChanged, AddressOf BoxTextChanged
            AddHandler Box.GotFocus, Sub() ShowText()
            AddHandler Box.LostFocus, Sub() ShowText()
            AddHandler Box.KeyPress, Sub(s, e) If Not Properties.MaskSettings.Allows(e.KeyChar) Then e.Handled = True
        End Sub

        Protected Overrides ReadOnly Property DefaultSize As Size
            Get
                Return New Size(100, 20)
            End Get
        End Property

        Public Property EditValue As Object
            Get
                Return _value
            End Get
            Set(value As Object)
                Text = If(value Is Nothing, "", value.ToString)
            End Set
        End Property

        Public Overrides Property Text As String
            Get
                Return _value
            End Get
            Set(value As String)
                If value Is Nothing Then value = ""
                If value = _value Then Return
                _value = value
                ShowText()
                OnTextChanged(EventArgs.Empty)
            End Set
        End Property

        ''' <summary>The text shown while the editor has no focus.</summary>
        <Browsable(False)>
        Public ReadOnly Property DisplayText As String
            Get
                Dim e As New Controls.CustomDisplayTextEventArgs(_value, Properties.DisplayFormat.GetDisplayText(_value))
                RaiseEvent CustomDisplayText(Me, e)
                Return e.DisplayText
            End Get
        End Property

        Private Sub ShowText()
            _showing = True
            Box.Text = If(Box.Focused, _value, DisplayText)
            _showing = False
        End Sub

        Private Sub BoxTextChanged(sender As Object, e As EventArgs)
            If _showing Then Return
            If Box.Text = _value Then Return
            _value = Box.Text
            OnTextChanged(EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>A label; with AllowHtmlString it draws &lt;b&gt;, &lt;i&gt;, &lt;u&gt;, &lt;color=x&gt; and &lt;/br&gt; markup.</summary>
    Public Class LabelControl
        Inherits Control

        Private Shared ReadOnly TagPattern As New Regex("<(/?)(b|i|u|color|br)(?:\s*=\s*([^>]*))?\s*/?>", RegexOptions.IgnoreCase)
        Private _allowHtml As Boolean
        Public ReadOnly Property Appearance As New DevExpress.Utils.AppearanceObject
        Public Property AutoSizeMode As LabelAutoSizeMode = LabelAutoSizeMode.Default

        Public Sub New()
            Appearance.Owner = Me
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        End Sub

        Public Property AllowHtmlString As Boolean
            Get
                Return _allowHtml
            End Get
            Set(value As Boolean)
                _allowHtml = value
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            If AutoSizeMode <> LabelAutoSizeMode.None Then Size = Layout(Nothing, Integer.MaxValue)
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim wrapWidth = If(Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap, Integer.MaxValue, Width)
            Layout(e.Graphics, wrapWidth)
        End Sub

        ''' <summary>One piece of text with its style.</summary>
        Private Structure Run
            Public Text As String
            Public Style As FontStyle
            Public Color As Color
            Public LineBreak As Boolean
        End Structure

        ''' <summary>The text split into styled runs; markup is read only with AllowHtmlString.</summary>
        Private Function Runs() As List(Of Run)
            Dim result As New List(Of Run)
            Dim text = If(MyBase.Text, "").Replace(vbCrLf, vbLf)
            Dim style As FontStyle = FontStyle.Regular
            Dim colors As New Stack(Of Color)
            colors.Push(ForeColor)
            Dim addText = Sub(s As String)
                              Dim lines = s.Split(ChrW(10))
                              For i = 0 To lines.Length - 1
                                  If i > 0 Then result.Add(New Run With {.LineBreak = True})
                                  If lines(i) <> "" Then result.Add(New Run With {.Text = lines(i), .Style = style, .Color = colors.Peek})
                              Next
                          End Sub
            If Not _allowHtml Then
                addText(text)
                Return result
            End If
            Dim pos = 0
            For Each m As Match In TagPattern.Matches(text)
                addText(text.Substring(pos, m.Index - pos))
                pos = m.Index + m.Length
                Dim closing = m.Groups(1).Value = "/"
                Select Case m.Groups(2).Value.ToLowerInvariant
                    Case "br" : result.Add(New Run With {.LineBreak = True})
                    Case "b" : style = If(closing, style And Not FontStyle.Bold, style Or FontStyle.Bold)
                    Case "i" : style = If(closing, style And Not FontStyle.Italic, style Or FontStyle.Italic)
                    Case "u" : style = If(closing, style And Not FontStyle.Underline, style Or FontStyle.Underline)
                    Case "color"
                        If closing Then
                            If colors.Count > 1 Then colors.Pop()
                        Else
                            colors.Push(ParseColor(m.Groups(3).Value, colors.Peek))
                        End If
                End Select
            Next
            addText(text.Substring(pos))
            Return result
        End Function

        Private Shared Function ParseColor(text As String, fallback As Color) As Color
            text = text.Trim.Trim(""""c, "'"c)
            Try
                If text.StartsWith("#") Then Return ColorTranslator.FromHtml(text)
                Dim parts = text.Split(","c)
                If parts.Length = 3 Then Return Color.FromArgb(CInt(parts(0)), CInt(parts(1)), CInt(parts(2)))
                Dim named = Color.FromName(text)
                If named.IsKnownColor Then Return named
            Catch ex As Exception
            End Try
            Return fallback
        End Function

        ''' <summary>Lays the runs out word by word within wrapWidth; draws them when g is given. Returns the size used.</summary>
        Private Overloads Function Layout(g As Graphics, wrapWidth As Integer) As Size
            Dim flags = TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix
            Dim x = 0, y = 0, lineHeight = Font.Height, widest = 0
            For Each r In Runs()
                If r.LineBreak Then
                    x = 0
                    y += lineHeight
                    Continue For
                End If
                Using f As New Font(Font, r.Style)
                    For Each word In Regex.Split(r.Text, "(?<= )")
                        If word = "" Then Continue For
                        Dim sz = TextRenderer.MeasureText(word, f, New Size(Integer.MaxValue, Integer.MaxValue), flags)
                        If x > 0 AndAlso x + sz.Width > wrapWidth AndAlso word.Trim <> "" Then
                            x = 0
                            y += lineHeight
                            If word.StartsWith(" ") Then Continue For
                        End If
                        If g IsNot Nothing Then TextRenderer.DrawText(g, word, f, New Point(x, y), r.Color, flags)
                        x += sz.Width
                        widest = Math.Max(widest, x)
                    Next
                End Using
            Next
            Return New Size(widest, y + lineHeight)
        End Function
    End Class
End Namespace
