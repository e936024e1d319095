' Stand-in for DevExpress.XtraLayout: a layout control that places its items' controls in rows.
' Items on the same Location.Y form a row; an item keeps its MaxSize where one is set and shares
' what is left of the row (or of the height) where it is not. Hidden items take no room.
Imports System.ComponentModel

Namespace DevExpress.XtraLayout.Utils
    Public Enum LayoutVisibility
        Always
        Never
        OnlyInCustomization
        OnlyInRuntime
    End Enum
End Namespace

Namespace DevExpress.XtraLayout

    Public Enum SizeConstraintsType
        [Default]
        SupportHorzAlignment
        Custom
    End Enum

    Public Enum TextAlignModeItem
        UseParentOptions
        AutoSize
        CustomSize
        AutoSizeInGroups
    End Enum

    Public MustInherit Class BaseLayoutItem
        Inherits Component
        Implements ISupportInitialize

        Private _visibility As Utils.LayoutVisibility = Utils.LayoutVisibility.Always
        Private _enabled As Boolean = True
        Private _minSize As Size, _maxSize As Size
        Friend Owner As LayoutControl

        Public Property Name As String = ""
        Public Property Text As String = ""
        Public Property TextVisible As Boolean = True
        Public Property TextSize As Size
        Public Property Location As Point
        Public Property Size As Size
        Public Property AllowHotTrack As Boolean = True

        Public Property MinSize As Size
            Get
                Return _minSize
            End Get
            Set(value As Size)
                _minSize = value
                Owner?.PerformLayout()
            End Set
        End Property

        Public Property MaxSize As Size
            Get
                Return _maxSize
            End Get
            Set(value As Size)
                _maxSize = value
                Owner?.PerformLayout()
            End Set
        End Property

        Public Property Visibility As Utils.LayoutVisibility
            Get
                Return _visibility
            End Get
            Set(value As Utils.LayoutVisibility)
                _visibility = value
                Owner?.PerformLayout()
            End Set
        End Property

        Public Overridable Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value
            End Set
        End Property

        Friend ReadOnly Property IsShown As Boolean
            Get
                Return _visibility = Utils.LayoutVisibility.Always OrElse _visibility = Utils.LayoutVisibility.OnlyInRuntime
            End Get
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>An item that holds one control.</summary>
    Public Class LayoutControlItem
        Inherits BaseLayoutItem

        Public Property Control As Control
        Public Property SizeConstraintsType As SizeConstraintsType = SizeConstraintsType.Default
        Public Property TextAlignMode As TextAlignModeItem = TextAlignModeItem.UseParentOptions
        Public Property TextLocation As DevExpress.Utils.Locations = DevExpress.Utils.Locations.Default
        Public Property TextToControlDistance As Integer

        Public Overrides Property Enabled As Boolean
            Get
                Return MyBase.Enabled
            End Get
            Set(value As Boolean)
                MyBase.Enabled = value
                If Control IsNot Nothing Then Control.Enabled = value
            End Set
        End Property
    End Class

    ''' <summary>An item that only takes room.</summary>
    Public Class EmptySpaceItem
        Inherits BaseLayoutItem
    End Class

    Public Class LayoutItemCollection
        Inherits List(Of BaseLayoutItem)
    End Class

    Public Class LayoutControlGroup
        Inherits BaseLayoutItem

        Public ReadOnly Property Items As New LayoutItemCollection
        Public Property EnableIndentsWithoutBorders As DevExpress.Utils.DefaultBoolean = DevExpress.Utils.DefaultBoolean.Default
        Public Property GroupBordersVisible As Boolean = True
    End Class

    Public Class LayoutControl
        Inherits Panel
        Implements ISupportInitialize

        Private Const Margin As Integer = 10
        Private Const ItemPadding As Integer = 2
        Private _root As LayoutControlGroup

        Public Property Root As LayoutControlGroup
            Get
                Return _root
            End Get
            Set(value As LayoutControlGroup)
                _root = value
                PerformLayout()
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            PerformLayout()
        End Sub

        Protected Overrides Sub OnLayout(e As LayoutEventArgs)
            MyBase.OnLayout(e)
            If _root Is Nothing Then Return
            For Each item In _root.Items
                item.Owner = Me
                Dim ci = TryCast(item, LayoutControlItem)
                If ci IsNot Nothing AndAlso ci.Control IsNot Nothing Then ci.Control.Visible = item.IsShown
            Next
            Dim rows = _root.Items.Where(Function(i) i.IsShown).GroupBy(Function(i) i.Location.Y).OrderBy(Function(g) g.Key).Select(Function(g) g.OrderBy(Function(i) i.Location.X).ToList).ToList
            If rows.Count = 0 Then Return

            ' Heights: a row is fixed when each item in it has a maximum height; the others share the rest.
            Dim fixedHeight = Function(i As BaseLayoutItem) If(i.MaxSize.Height > 0, i.MaxSize.Height, -1)
            Dim rowHeights = rows.Select(Function(r) If(r.All(Function(i) fixedHeight(i) > 0), r.Max(Function(i) fixedHeight(i)), -1)).ToList
            Dim flexibleRows = rowHeights.Where(Function(h) h < 0).Count
            Dim spareHeight = Math.Max(0, ClientSize.Height - 2 * Margin - rowHeights.Where(Function(h) h > 0).Sum)
            Dim width = Math.Max(0, ClientSize.Width - 2 * Margin)

            Dim y = Margin
            For r = 0 To rows.Count - 1
                Dim rowItems = rows(r)
                Dim h = If(rowHeights(r) > 0, rowHeights(r), Math.Max(rowItems.Max(Function(i) i.MinSize.Height), spareHeight \ Math.Max(1, flexibleRows)))
                Dim fixedWidths = rowItems.Select(Function(i) If(i.MaxSize.Width > 0, i.MaxSize.Width, -1)).ToList
                Dim flexibleItems = fixedWidths.Where(Function(w) w < 0).Count
                Dim spareWidth = Math.Max(0, width - fixedWidths.Where(Function(w) w > 0).Sum)
                Dim x = Margin
                For k = 0 To rowItems.Count - 1
                    Dim w = If(fixedWidths(k) > 0, fixedWidths(k), Math.Max(rowItems(k).MinSize.Width, spareWidth \ Math.Max(1, flexibleItems)))
                    Dim ci = TryCast(rowItems(k), LayoutControlItem)
                    If ci IsNot Nothing AndAlso ci.Control IsNot Nothing Then
                        ci.Control.Bounds = New Rectangle(x + ItemPadding, y + ItemPadding, Math.Max(0, w - 2 * ItemPadding), Math.Max(0, h - 2 * ItemPadding))
                    End If
                    x += w
                Next
                y += h
            Next
        End Sub
    End Class
End Namespace
