Imports System.ComponentModel

''' <summary>
''' A panel with a header button that expands it to ExpandedHeight and collapses it to the header;
''' it raises PanelExpanded or PanelContracted when IsExpanded changes.
''' </summary>
Public Class AFTPanelXpand
    Inherits Panel

    ''' <summary>
    ''' Raised from the IsExpanded setter only after the value has actually changed, so setting the
    ''' current value again raises neither event.
    ''' </summary>
    Public Event PanelExpanded(Panel As AFTPanelXpand)
    Public Event PanelContracted(Panel As AFTPanelXpand)

    Private ReadOnly HeaderButton As New Button With {.FlatStyle = FlatStyle.Flat, .TextAlign = ContentAlignment.MiddleLeft,
        .ImageAlign = ContentAlignment.MiddleRight, .TextImageRelation = TextImageRelation.Overlay, .TabStop = False}
    Private ReadOnly HeaderLabel As New Label With {.TextAlign = ContentAlignment.MiddleLeft}
    Private _IsExpanded As Boolean = True
    ''' <summary>
    ''' Starting expanded height. Each later resize made while expanded and not by ApplyHeight
    ''' overwrites it, so it follows the last height the user or designer gave.
    ''' </summary>
    Private _ExpandedHeight As Integer = 100
    Private _HeaderHeight As Integer = 25
    Private _HasHeader As Boolean = True
    Private _FillHeaderWithButton As Boolean = True
    Private _CollapsedImage As Image
    Private _ExpandedImage As Image
    Private _BorderColor As Color = SystemColors.ControlDark
    ''' <summary>
    ''' All five border flags start False, so no lines are drawn until one is set.
    ''' </summary>
    Private _BorderTop, _BorderBottom, _BorderLeft, _BorderRight, _BorderUnderHeader As Boolean
    ' Set while the panel sizes itself, so that only the user's (or designer's) sizes change ExpandedHeight.
    Private Sizing As Boolean

    ''' <summary>
    ''' ArrangeHeader runs last, once both header controls are in Controls, so their first bounds,
    ''' visibility and image match the default fields.
    ''' </summary>
    Public Sub New()
        HeaderButton.FlatAppearance.BorderSize = 0
        ' A click goes through the IsExpanded setter, so it resizes the panel and raises the
        ' matching event just as setting the property in code does.
        AddHandler HeaderButton.Click, Sub() IsExpanded = Not IsExpanded
        Controls.Add(HeaderLabel)
        Controls.Add(HeaderButton)
        ArrangeHeader()
    End Sub

    ''' <summary>Whether the panel shows its contents; changing it resizes the panel and raises PanelExpanded or PanelContracted.</summary>
    <DefaultValue(True)>
    Public Property IsExpanded As Boolean
        Get
            Return _IsExpanded
        End Get
        Set(Value As Boolean)
            ' Returning early keeps a repeated value from resizing the panel or raising an event
            ' twice.
            If Value = _IsExpanded Then Exit Property
            _IsExpanded = Value
            ApplyHeight()
            ' ApplyHeight may not change the height (for example when HeightMin fixes it), and
            ' then OnSizeChanged does not run. This call makes sure the image still switches.
            ArrangeHeader()
            If Value Then RaiseEvent PanelExpanded(Me) Else RaiseEvent PanelContracted(Me)
        End Set
    End Property

    ''' <summary>The height while expanded; sizing the expanded panel changes it.</summary>
    Public Property ExpandedHeight As Integer
        Get
            Return _ExpandedHeight
        End Get
        Set(Value As Integer)
            ' The value is stored even while collapsed. ApplyHeight then keeps the header height,
            ' and the new value shows at the next expand.
            _ExpandedHeight = Value
            ApplyHeight()
        End Set
    End Property

    Public Property HeaderHeight As Integer
        Get
            Return _HeaderHeight
        End Get
        Set(Value As Integer)
            _HeaderHeight = Value
            ' The header is laid out first, then the height is applied so a collapsed panel
            ' matches the new header height.
            ArrangeHeader()
            ApplyHeight()
        End Set
    End Property

    ''' <summary>The least and the greatest height (0: no limit).</summary>
    Public Property HeightMin As Integer
    ''' <summary>
    ''' Within ApplyHeight the maximum is applied before the minimum, so when HeightMin exceeds
    ''' HeightMax the minimum wins. For example, a maximum of 50 and a minimum of 80 give 80.
    ''' </summary>
    Public Property HeightMax As Integer
    ''' <summary>When expanded, the panel reaches down to its container's bottom.</summary>
    Public Property ExpandToFillContainer As Boolean

    Public Property HasHeader As Boolean
        Get
            Return _HasHeader
        End Get
        Set(Value As Boolean)
            ' Only the header layout is redone here. The collapsed height (0 without a header)
            ' follows at the next ApplyHeight.
            _HasHeader = Value
            ArrangeHeader()
        End Set
    End Property

    ''' <summary>The header button spans the header (True) or is a small button before the caption.</summary>
    Public Property FillHeaderWithButton As Boolean
        Get
            Return _FillHeaderWithButton
        End Get
        Set(Value As Boolean)
            _FillHeaderWithButton = Value
            ArrangeHeader()
        End Set
    End Property

    Public Property Caption As String
        Get
            Return HeaderLabel.Text
        End Get
        Set(Value As String)
            ' With FillHeaderWithButton set, ArrangeHeader copies this text onto the button and
            ' the label stays hidden.
            HeaderLabel.Text = Value
            ArrangeHeader()
        End Set
    End Property

    Public Property CollapsedImage As Image
        Get
            Return _CollapsedImage
        End Get
        Set(Value As Image)
            _CollapsedImage = Value
            ArrangeHeader()
        End Set
    End Property

    Public Property ExpandedImage As Image
        Get
            Return _ExpandedImage
        End Get
        Set(Value As Image)
            _ExpandedImage = Value
            ArrangeHeader()
        End Set
    End Property

    Public Property BorderColor As Color
        Get
            Return _BorderColor
        End Get
        Set(Value As Color)
            _BorderColor = Value
            ' The border setters only repaint. OnPaint reads the fields each time it draws.
            Invalidate()
        End Set
    End Property

    Public Property BorderTop As Boolean
        Get
            Return _BorderTop
        End Get
        Set(Value As Boolean)
            _BorderTop = Value
            Invalidate()
        End Set
    End Property

    Public Property BorderBottom As Boolean
        Get
            Return _BorderBottom
        End Get
        Set(Value As Boolean)
            _BorderBottom = Value
            Invalidate()
        End Set
    End Property

    Public Property BorderLeft As Boolean
        Get
            Return _BorderLeft
        End Get
        Set(Value As Boolean)
            _BorderLeft = Value
            Invalidate()
        End Set
    End Property

    Public Property BorderRight As Boolean
        Get
            Return _BorderRight
        End Get
        Set(Value As Boolean)
            _BorderRight = Value
            Invalidate()
        End Set
    End Property

    Public Property BorderUnderHeader As Boolean
        Get
            Return _BorderUnderHeader
        End Get
        Set(Value As Boolean)
            _BorderUnderHeader = Value
            Invalidate()
        End Set
    End Property

    ''' <summary>Sets the height for the current state: the header alone, or the expanded height within the limits.</summary>
    Private Sub ApplyHeight()
        Dim NewHeight As Integer
        If Not _IsExpanded Then
            NewHeight = If(_HasHeader, _HeaderHeight, 0)
        ElseIf ExpandToFillContainer AndAlso Parent IsNot Nothing Then
            ' The panel reaches the parent's bottom edge. For example, a client height of 400 and
            ' a Top of 120 give 280.
            NewHeight = Parent.ClientSize.Height - Top
        Else
            NewHeight = _ExpandedHeight
        End If
        ' A HeightMax of 0 means no upper limit. HeightMin is always applied, and its default of 0
        ' leaves any height unchanged.
        If HeightMax > 0 Then NewHeight = Math.Min(NewHeight, HeightMax)
        NewHeight = Math.Max(NewHeight, HeightMin)
        ' Sizing stays set only while Height is assigned, so OnSizeChanged can tell this resize
        ' from one made by the user.
        Sizing = True
        Height = NewHeight
        Sizing = False
    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        ' Only user-made resizes of an expanded panel are kept. In fill-container mode the height
        ' comes from the parent and is not stored.
        If _IsExpanded AndAlso Not Sizing AndAlso Not ExpandToFillContainer Then _ExpandedHeight = Height
        ArrangeHeader()
    End Sub

    Private Sub ArrangeHeader()
        ' OnSizeChanged can run inside the base Panel constructor, before VB runs this class's
        ' field initializers, and HeaderButton is still Nothing then.
        If HeaderButton Is Nothing Then Exit Sub
        HeaderButton.Visible = _HasHeader
        HeaderLabel.Visible = _HasHeader And Not _FillHeaderWithButton
        HeaderButton.Image = If(_IsExpanded, _ExpandedImage, _CollapsedImage)
        If _FillHeaderWithButton Then
            HeaderButton.SetBounds(0, 0, ClientSize.Width, _HeaderHeight)
            HeaderButton.Text = HeaderLabel.Text
        Else
            HeaderButton.SetBounds(0, 0, _HeaderHeight, _HeaderHeight)
            HeaderButton.Text = ""
            ' The label starts just right of the square button. Math.Max keeps its width from
            ' going negative when the panel is narrower than the header height.
            HeaderLabel.SetBounds(_HeaderHeight, 0, Math.Max(0, ClientSize.Width - _HeaderHeight), _HeaderHeight)
        End If
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using BorderPen As New Pen(_BorderColor)
            ' R and B are the last pixel column and row inside the client area. For example, a
            ' width of 200 puts the right border at x = 199.
            Dim R = ClientSize.Width - 1, B = ClientSize.Height - 1
            If _BorderTop Then e.Graphics.DrawLine(BorderPen, 0, 0, R, 0)
            If _BorderBottom Then e.Graphics.DrawLine(BorderPen, 0, B, R, B)
            If _BorderLeft Then e.Graphics.DrawLine(BorderPen, 0, 0, 0, B)
            If _BorderRight Then e.Graphics.DrawLine(BorderPen, R, 0, R, B)
            ' The line under the header is drawn at y = HeaderHeight and only while a header is
            ' shown.
            If _BorderUnderHeader And _HasHeader Then e.Graphics.DrawLine(BorderPen, 0, _HeaderHeight, R, _HeaderHeight)
        End Using
    End Sub

End Class
