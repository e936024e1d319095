''' <summary>The text of a help tip: a title and a short description with markup (&lt;b&gt;, &lt;color=x&gt;, &lt;/br&gt;).</summary>
Public Class RENVEVIATipData
    Public Property Title As String = ""
    Public Property ShortDescription As String = ""
End Class

''' <summary>
''' A help tip that flies out beside its target control while the mouse is over it. The tip itself
''' lives, hidden, in its owner's Controls, so that the owner can find and remove its tips.
''' </summary>
Public Class RENVEVIATooltipFlyout
    Inherits Control

    Private ReadOnly Target As Control
    Private ReadOnly Data As RENVEVIATipData
    Private ReadOnly BeakLocation As DevExpress.Utils.BeakPanelBeakLocation
    Private ReadOnly BorderWidth As Integer
    Private ReadOnly TipWidth As Integer
    Private Popup As Form

    Private Sub New(Target As Control, Data As RENVEVIATipData, BeakLocation As DevExpress.Utils.BeakPanelBeakLocation, BorderWidth As Integer, TipWidth As Integer)
        Me.Target = Target
        Me.Data = Data
        Me.BeakLocation = BeakLocation
        Me.BorderWidth = BorderWidth
        Me.TipWidth = TipWidth
        Visible = False
        AddHandler Target.MouseEnter, Sub() ShowTip()
        AddHandler Target.MouseLeave, Sub() HideTip()
        AddHandler Target.Disposed, Sub() Dispose()
    End Sub

    ''' <summary>
    ''' Makes a tip for Target and adds it to Owner's Controls. Image is shown before the title when
    ''' given; the beak location is the side of the tip that points at Target; TipWidth is the width of the tip.
    ''' </summary>
    Public Shared Function CreateFlyoutTip(Target As Control, Owner As Control, Data As RENVEVIATipData, Image As Image, BeakLocation As DevExpress.Utils.BeakPanelBeakLocation, BorderWidth As Integer, TipWidth As Integer) As RENVEVIATooltipFlyout
        Dim Tip As New RENVEVIATooltipFlyout(Target, Data, BeakLocation, BorderWidth, TipWidth)
        Tip.TipImage = Image
        Owner.Controls.Add(Tip)
        Return Tip
    End Function

    Private TipImage As Image

    ''' <summary>Whether the tip is showing.</summary>
    Public ReadOnly Property IsShowing As Boolean
        Get
            Return Popup IsNot Nothing AndAlso Popup.Visible
        End Get
    End Property

    Private Sub ShowTip()
        If Popup Is Nothing Then Popup = BuildPopup()
        Dim Bounds = Target.RectangleToScreen(Target.ClientRectangle)
        Select Case BeakLocation
            Case DevExpress.Utils.BeakPanelBeakLocation.Right : Popup.Location = New Point(Bounds.Left - Popup.Width, Bounds.Top)
            Case DevExpress.Utils.BeakPanelBeakLocation.Top : Popup.Location = New Point(Bounds.Left, Bounds.Bottom)
            Case DevExpress.Utils.BeakPanelBeakLocation.Bottom : Popup.Location = New Point(Bounds.Left, Bounds.Top - Popup.Height)
            Case Else : Popup.Location = New Point(Bounds.Right, Bounds.Top)
        End Select
        Popup.Show()
    End Sub

    Private Sub HideTip()
        If Popup IsNot Nothing Then Popup.Hide()
    End Sub

    Private Function BuildPopup() As Form
        Dim Frm As New Form With {.FormBorderStyle = FormBorderStyle.None, .ShowInTaskbar = False, .StartPosition = FormStartPosition.Manual,
            .TopMost = True, .BackColor = SystemColors.ControlDark, .Padding = New Padding(BorderWidth)}
        Dim Inner As New Panel With {.Dock = DockStyle.Fill, .BackColor = SystemColors.Info, .Padding = New Padding(6)}
        Dim Title As New Label With {.Text = Data.Title, .Font = New Font(Font, FontStyle.Bold), .AutoSize = False, .Dock = DockStyle.Top, .Height = Font.Height + 6,
            .Image = TipImage, .ImageAlign = ContentAlignment.MiddleLeft, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(If(TipImage Is Nothing, 0, TipImage.Width + 4), 0, 0, 0)}
        Dim Description As New DevExpress.XtraEditors.LabelControl With {.AllowHtmlString = True, .AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None,
            .Text = Data.ShortDescription, .Dock = DockStyle.Fill, .ForeColor = SystemColors.InfoText}
        Description.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        Inner.Controls.Add(Description)
        Inner.Controls.Add(Title)
        Frm.Controls.Add(Inner)
        Frm.Size = New Size(TipWidth, Title.Height + 12 + 2 * BorderWidth + Description.PreferredHeight(TipWidth - 12 - 2 * BorderWidth))
        Return Frm
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso Popup IsNot Nothing Then Popup.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
