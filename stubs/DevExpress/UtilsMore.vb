' Stand-in for DevExpress.Utils, DevExpress.Data and DevExpress.Utils.Drawing: the settings enums, the
' display format, the text and border options of an appearance, and a drawing cache over GDI+.
Namespace DevExpress.Utils

    Public Enum DefaultBoolean
        [True]
        [False]
        [Default]
    End Enum

    Public Enum VertAlignment
        [Default]
        Top
        Center
        Bottom
    End Enum

    Public Enum HorzAlignment
        [Default]
        Near
        Center
        Far
    End Enum

    Public Enum WordWrap
        [Default]
        Wrap
        NoWrap
    End Enum

    Public Enum FormatType
        None
        Numeric
        DateTime
        Custom
    End Enum

    Public Enum Locations
        [Default]
        Left
        Top
        Right
        Bottom
    End Enum

    Public Enum BeakPanelBeakLocation
        [Default]
        Left
        Top
        Right
        Bottom
    End Enum

    ''' <summary>How a value is turned into text: a .NET format string applied to numbers (and dates).</summary>
    Public Class FormatInfo
        Public Property FormatType As FormatType = FormatType.None
        Public Property FormatString As String = ""

        ''' <summary>The value as text: formatted when it is a number (or date) and a format string is set.</summary>
        Public Function GetDisplayText(value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            If FormatString <> "" AndAlso TypeOf value Is IFormattable AndAlso Not TypeOf value Is String AndAlso Not TypeOf value Is Boolean Then
                Return DirectCast(value, IFormattable).ToString(FormatString, Globalization.CultureInfo.CurrentCulture)
            End If
            Return value.ToString
        End Function
    End Class

    Public Class TextOptions
        Public Property HAlignment As HorzAlignment = HorzAlignment.Default
        Public Property VAlignment As VertAlignment = VertAlignment.Default
        Public Property WordWrap As WordWrap = WordWrap.Default
    End Class

    Public Class AppearanceOptions
        Public Property UseForeColor As Boolean
        Public Property UseBackColor As Boolean
        Public Property UseFont As Boolean
        Public Property UseTextOptions As Boolean
        Public Property UseBorderColor As Boolean
    End Class

    Partial Public Class AppearanceObject
        Public ReadOnly Property TextOptions As New TextOptions
        Public ReadOnly Property Options As New AppearanceOptions
        Public Property BorderColor As Color = Color.Empty

        Public Function GetFont() As Font
            Return Font
        End Function

        ''' <summary>A string format that follows TextOptions.</summary>
        Public Function GetStringFormat() As StringFormat
            Dim format As New StringFormat
            Select Case TextOptions.HAlignment
                Case HorzAlignment.Center : format.Alignment = StringAlignment.Center
                Case HorzAlignment.Far : format.Alignment = StringAlignment.Far
                Case Else : format.Alignment = StringAlignment.Near
            End Select
            Select Case TextOptions.VAlignment
                Case VertAlignment.Top : format.LineAlignment = StringAlignment.Near
                Case VertAlignment.Bottom : format.LineAlignment = StringAlignment.Far
                Case Else : format.LineAlignment = StringAlignment.Center
            End Select
            If TextOptions.WordWrap = WordWrap.NoWrap Then format.FormatFlags = StringFormatFlags.NoWrap
            Return format
        End Function
    End Class
End Namespace

Namespace DevExpress.Utils.Drawing

    ''' <summary>Draws on one Graphics with colours and widths given per call.</summary>
    Public Class GraphicsCache
        Public ReadOnly Property Graphics As Graphics

        Public Sub New(g As Graphics)
            Graphics = g
        End Sub

        Public Sub DrawLine(x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer, color As Color, width As Integer)
            Using p As New Pen(color, width)
                Graphics.DrawLine(p, x1, y1, x2, y2)
            End Using
        End Sub

        Public Sub DrawRectangle(x As Integer, y As Integer, width As Integer, height As Integer, color As Color, thickness As Integer)
            Using p As New Pen(color, thickness)
                Graphics.DrawRectangle(p, x, y, width, height)
            End Using
        End Sub

        Public Sub FillRectangle(brush As Brush, x As Integer, y As Integer, width As Integer, height As Integer)
            Graphics.FillRectangle(brush, x, y, width, height)
        End Sub

        Public Sub FillRectangle(color As Color, rect As Rectangle)
            Using b As New SolidBrush(color)
                Graphics.FillRectangle(b, rect)
            End Using
        End Sub

        Public Sub DrawString(text As String, font As Font, color As Color, rect As Rectangle, format As StringFormat)
            Using b As New SolidBrush(color)
                Graphics.DrawString(text, font, b, rect, format)
            End Using
        End Sub
    End Class

    ''' <summary>What an element painter draws, and where.</summary>
    Public Class ObjectInfoArgs
        Public Property Bounds As Rectangle
        Public Property Cache As GraphicsCache
    End Class

    ''' <summary>Draws one kind of element; DrawObject hands it the cache to draw on.</summary>
    Public Class ObjectPainter
        Public Overridable Sub DrawObject(info As ObjectInfoArgs)
        End Sub

        Public Shared Sub DrawObject(cache As GraphicsCache, painter As ObjectPainter, info As ObjectInfoArgs)
            If painter Is Nothing OrElse info Is Nothing Then Return
            info.Cache = cache
            painter.DrawObject(info)
        End Sub
    End Class

    Public Class DrawElementInfo
        Public Property Visible As Boolean = True
        Public Property ElementPainter As ObjectPainter
        Public Property ElementInfo As ObjectInfoArgs
    End Class
End Namespace

Namespace DevExpress.Data
    Public Enum ColumnSortOrder
        None
        Ascending
        Descending
    End Enum
End Namespace

Namespace DevExpress.Data.Mask
    ''' <summary>Marks a numeric mask: the editor takes only digits (and, unless the mask is "d", a sign and decimal point).</summary>
    Public Class NumericMaskManager
    End Class
End Namespace
