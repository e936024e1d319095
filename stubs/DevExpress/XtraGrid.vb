' Stand-in for DevExpress.XtraGrid: a grid control that shows a DataTable through a Windows Forms
' DataGridView. Its GridView keeps the columns, sorts the rows (custom sorts through
' CustomColumnSort), formats cells (DisplayFormat, then CustomColumnDisplayText) and colours rows
' (RowStyle). Row handles are positions in the sorted rows.
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid

Namespace DevExpress.XtraGrid

    Public Enum ColumnSortMode
        [Default]
        Value
        DisplayText
        Custom
    End Enum

    Public Class PaintExEventArgs
        Inherits EventArgs
        Public ReadOnly Property Cache As DevExpress.Utils.Drawing.GraphicsCache
        Public Sub New(cache As DevExpress.Utils.Drawing.GraphicsCache)
            Me.Cache = cache
        End Sub
    End Class

    Public Class ViewRepositoryCollection
        Inherits List(Of BaseView)
    End Class

    Public Class GridControl
        Inherits Control
        Implements ISupportInitialize

        ''' <summary>
        ''' Read-only and holding display text only, so no cell can be edited here whatever
        ''' OptionsColumn says, while a DevExpress grid edits cells in place by default.
        ''' </summary>
        Friend ReadOnly Table As New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
        Private _mainView As BaseView
        Private _dataSource As Object

        Public ReadOnly Property ViewCollection As New ViewRepositoryCollection
        Public Event PaintEx As EventHandler(Of PaintExEventArgs)

        Public Sub New()
            Controls.Add(Table)
            AddHandler Table.Paint, Sub(s, e) RaiseEvent PaintEx(Me, New PaintExEventArgs(New DevExpress.Utils.Drawing.GraphicsCache(e.Graphics)))
        End Sub

        Public Property MainView As BaseView
            Get
                Return _mainView
            End Get
            Set(value As BaseView)
                _mainView = value
                If value IsNot Nothing Then value.GridControl = Me
            End Set
        End Property

        ''' <summary>A DataTable (or DataView) whose rows the main view shows.</summary>
        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(value As Object)
                _dataSource = value
                _mainView?.DataSourceChanged()
            End Set
        End Property

        Friend ReadOnly Property DataTable As DataTable
            Get
                ' Only a DataTable or DataView works here; for a DataView its underlying table is
                ' shown, so its RowFilter and Sort are not applied, and any other source such as a
                ' list gives no rows, though DevExpress binds to any list.
                If TypeOf _dataSource Is DataView Then Return DirectCast(_dataSource, DataView).Table
                Return TryCast(_dataSource, DataTable)
            End Get
        End Property

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            _mainView?.RefreshRows()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Columns

    Public Class OptionsColumn
        Public Property [ReadOnly] As Boolean
        Public Property AllowEdit As Boolean = True
    End Class

    Public Class GridColumn
        Public Property Caption As String = ""
        Public Property FieldName As String = ""
        Public Property Tag As Object
        Public Property Width As Integer = 75
        Public Property Visible As Boolean = True
        Public Property SortMode As ColumnSortMode = ColumnSortMode.Default
        Public ReadOnly Property OptionsColumn As New OptionsColumn
        Public ReadOnly Property DisplayFormat As New FormatInfo
        Public ReadOnly Property AppearanceCell As New AppearanceObject
    End Class

    Public Class GridColumnCollection
        Inherits System.Collections.ObjectModel.Collection(Of GridColumn)

        ''' <summary>The column showing the field; Nothing when there is none.</summary>
        Default Public Overloads ReadOnly Property Item(fieldName As String) As GridColumn
            Get
                Return Me.FirstOrDefault(Function(c) String.Equals(c.FieldName, fieldName, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    Public Class GridColumnSortInfo
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property SortOrder As DevExpress.Data.ColumnSortOrder
        Public Sub New(column As GridColumn, sortOrder As DevExpress.Data.ColumnSortOrder)
            Me.Column = column
            Me.SortOrder = sortOrder
        End Sub
    End Class

    Public Class GridColumnSortInfoCollection
        Inherits List(Of GridColumnSortInfo)
        Friend View As ColumnView

        ''' <summary>Replaces the sort and re-sorts the rows.</summary>
        Public Sub ClearAndAddRange(sortInfos() As GridColumnSortInfo)
            Clear()
            AddRange(sortInfos.Where(Function(s) s IsNot Nothing AndAlso s.Column IsNot Nothing))
            View?.SortChanged()
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Views.Base

    Public Enum GridRowCellState
        [Default] = 0
        Focused = 1
        Selected = 2
    End Enum

    Public Class CustomColumnSortEventArgs
        Inherits EventArgs
        Public Property Column As GridColumn
        Public Property Value1 As Object
        Public Property Value2 As Object
        Public Property ListSourceRowIndex1 As Integer
        Public Property ListSourceRowIndex2 As Integer
        Public Property SortOrder As DevExpress.Data.ColumnSortOrder
        Public Property Handled As Boolean
        Public Property Result As Integer
    End Class

    Public Class CustomColumnDisplayTextEventArgs
        Inherits EventArgs
        Public Property Column As GridColumn
        Public Property Value As Object
        Public Property DisplayText As String
        Public Property ListSourceRowIndex As Integer
    End Class

    Public MustInherit Class BaseView
        Inherits Component
        Implements ISupportInitialize

        Private _grid As GridControl
        Public Property Name As String = ""
        Public Property Tag As Object

        Public Property GridControl As GridControl
            Get
                Return _grid
            End Get
            Set(value As GridControl)
                _grid = value
                DataSourceChanged()
            End Set
        End Property

        Friend MustOverride Sub DataSourceChanged()
        Friend MustOverride Sub RefreshRows()

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>The rows of the data source in sorted order, with their columns.</summary>
    Public MustInherit Class ColumnView
        Inherits BaseView

        Private _table As DataTable
        Private _order As New List(Of DataRow)
        Private _dirty As Boolean
        Private _topRowIndex As Integer
        Private _focusedRowHandle As Integer

        Public ReadOnly Property Columns As New GridColumnCollection
        Public ReadOnly Property SortInfo As New GridColumnSortInfoCollection
        Public Event CustomColumnSort As EventHandler(Of CustomColumnSortEventArgs)
        Public Event CustomColumnDisplayText As EventHandler(Of CustomColumnDisplayTextEventArgs)
        Public Event EndSorting As EventHandler

        Public Sub New()
            SortInfo.View = Me
        End Sub

        ''' <summary>Makes one column per field of the table.</summary>
        Public Sub PopulateColumns(table As DataTable)
            Columns.Clear()
            For Each c As DataColumn In table.Columns
                Columns.Add(New GridColumn With {.FieldName = c.ColumnName, .Caption = c.Caption})
            Next
            MarkDirty()
        End Sub

        Friend Overrides Sub DataSourceChanged()
            If _table IsNot Nothing Then
                RemoveHandler _table.RowChanged, AddressOf TableChanged
                RemoveHandler _table.RowDeleted, AddressOf TableChanged
                RemoveHandler _table.TableCleared, AddressOf TableChanged
            End If
            _table = GridControl?.DataTable
            If _table IsNot Nothing Then
                AddHandler _table.RowChanged, AddressOf TableChanged
                AddHandler _table.RowDeleted, AddressOf TableChanged
                AddHandler _table.TableCleared, AddressOf TableChanged
            End If
            MarkDirty()
        End Sub

        Private Sub TableChanged(sender As Object, e As EventArgs)
            MarkDirty()
        End Sub

        ''' <summary>Rows are re-sorted and shown once the current work is done (or when they are read).</summary>
        Private Sub MarkDirty()
            If _dirty Then Return
            _dirty = True
            If GridControl IsNot Nothing AndAlso GridControl.IsHandleCreated Then GridControl.BeginInvoke(New Action(AddressOf EnsureCurrent))
        End Sub

        Protected Sub EnsureCurrent()
            If _dirty Then RefreshRows()
        End Sub

        Friend Sub SortChanged()
            RefreshRows()
            RaiseEvent EndSorting(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Number of rows shown.</summary>
        Public ReadOnly Property RowCount As Integer
            Get
                EnsureCurrent()
                Return _order.Count
            End Get
        End Property

        Public Function GetRowCellValue(rowHandle As Integer, fieldName As String) As Object
            EnsureCurrent()
            If rowHandle < 0 OrElse rowHandle >= _order.Count Then Return Nothing
            Return _order(rowHandle)(fieldName)
        End Function

        ''' <summary>The text the grid shows in a cell: the column's DisplayFormat, then CustomColumnDisplayText.</summary>
        Public Function GetRowCellDisplayText(rowHandle As Integer, column As GridColumn) As String
            Dim value = GetRowCellValue(rowHandle, column.FieldName)
            Dim e As New CustomColumnDisplayTextEventArgs With {.Column = column, .Value = value, .DisplayText = column.DisplayFormat.GetDisplayText(value),
                .ListSourceRowIndex = If(rowHandle >= 0 AndAlso rowHandle < _order.Count, _table.Rows.IndexOf(_order(rowHandle)), -1)}
            RaiseEvent CustomColumnDisplayText(Me, e)
            Return e.DisplayText
        End Function

        Public Property TopRowIndex As Integer
            Get
                ' Returns the last value assigned, not the row the user has scrolled to; in
                ' DevExpress it tracks scrolling.
                Return _topRowIndex
            End Get
            Set(value As Integer)
                _topRowIndex = value
                ShowPosition()
            End Set
        End Property

        Public Property FocusedRowHandle As Integer
            Get
                ' A row the user clicks does not change this value and no focus-change event is
                ' raised, unlike DevExpress, where clicking moves the focused row.
                Return _focusedRowHandle
            End Get
            Set(value As Integer)
                _focusedRowHandle = value
                ShowPosition()
            End Set
        End Property

        ''' <summary>Redraws the rows with their current styles.</summary>
        Public Sub LayoutChanged()
            RefreshRows()
        End Sub

        Friend Overrides Sub RefreshRows()
            _dirty = False
            _order = If(_table Is Nothing, New List(Of DataRow), _table.Rows.Cast(Of DataRow).Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso r.RowState <> DataRowState.Detached).ToList)
            ' Only the first entry with an order counts; DevExpress sorts by every column in
            ' SortInfo in turn.
            Dim sort = SortInfo.FirstOrDefault(Function(s) s.SortOrder <> DevExpress.Data.ColumnSortOrder.None)
            If sort IsNot Nothing Then
                Dim sign = If(sort.SortOrder = DevExpress.Data.ColumnSortOrder.Descending, -1, 1)
                ' OrderBy is a stable sort, so equal values keep the data source's order.
                _order = _order.OrderBy(Function(r) r, Comparer(Of DataRow).Create(Function(a, b) sign * CompareRows(sort, a, b))).ToList
            End If
            ShowRows(_order)
        End Sub

        Private Function CompareRows(sort As GridColumnSortInfo, a As DataRow, b As DataRow) As Integer
            Dim v1 = a(sort.Column.FieldName), v2 = b(sort.Column.FieldName)
            If sort.Column.SortMode = ColumnSortMode.Custom Then
                Dim e As New CustomColumnSortEventArgs With {.Column = sort.Column, .Value1 = v1, .Value2 = v2, .SortOrder = sort.SortOrder,
                    .ListSourceRowIndex1 = _table.Rows.IndexOf(a), .ListSourceRowIndex2 = _table.Rows.IndexOf(b)}
                RaiseEvent CustomColumnSort(Me, e)
                If e.Handled Then Return e.Result
            End If
            If IsDBNull(v1) OrElse IsDBNull(v2) Then Return If(IsDBNull(v1), 0, 1) - If(IsDBNull(v2), 0, 1)
            Return Comparer.Default.Compare(v1, v2)
        End Function

        Protected MustOverride Sub ShowRows(rows As List(Of DataRow))
        Protected MustOverride Sub ShowPosition()
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Views.Grid

    Public Enum GridMultiSelectMode
        RowSelect
        CellSelect
        CheckBoxRowSelect
    End Enum

    Public Class PopupMenuShowingEventArgs
        Inherits EventArgs
        Public Property Allow As Boolean = True
        Public Property Column As GridColumn
    End Class

    Public Class RowStyleEventArgs
        Inherits EventArgs
        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Appearance As New AppearanceObject
        Public Sub New(rowHandle As Integer)
            Me.RowHandle = rowHandle
        End Sub
    End Class

    Public Class GridOptionsCustomization
        Public Property AllowFilter As Boolean = True
        Public Property AllowGroup As Boolean = True
        Public Property AllowColumnMoving As Boolean = True
    End Class

    Public Class GridOptionsView
        ''' <summary>
        ''' ShowGroupPanel, like AllowFilter and AllowGroup, is never read, so the grid here has no
        ''' group panel, filtering or grouping, which DevExpress offers by default.
        ''' </summary>
        Public Property ShowGroupPanel As Boolean = True
        Public Property ShowIndicator As Boolean = True
        Public Property ColumnHeaderAutoHeight As DefaultBoolean = DefaultBoolean.Default
        Public Property ColumnAutoWidth As Boolean = True
    End Class

    Public Class GridOptionsSelection
        Public Property MultiSelect As Boolean
        Public Property MultiSelectMode As GridMultiSelectMode = GridMultiSelectMode.RowSelect
    End Class

    Public Class GridOptionsBehavior
        Public Property AllowPartialRedrawOnScrolling As Boolean = True
    End Class

    Public Class GridViewAppearances
        Public ReadOnly Property Empty As New AppearanceObject
        Public ReadOnly Property HeaderPanel As New AppearanceObject
    End Class

    Public Class GridView
        Inherits ColumnView

        Public ReadOnly Property OptionsCustomization As New GridOptionsCustomization
        Public ReadOnly Property OptionsView As New GridOptionsView
        Public ReadOnly Property OptionsSelection As New GridOptionsSelection
        Public ReadOnly Property OptionsBehavior As New GridOptionsBehavior
        Public ReadOnly Property Appearance As New GridViewAppearances
        Public Property BorderStyle As DevExpress.XtraEditors.Controls.BorderStyles = DevExpress.XtraEditors.Controls.BorderStyles.Default
        Public Event PopupMenuShowing As EventHandler(Of PopupMenuShowingEventArgs)
        Public Event RowStyle As EventHandler(Of RowStyleEventArgs)
        Private _hooked As DataGridView

        ''' <summary>This grid draws through a DataGridView and keeps no view info of its own.</summary>
        Public Function GetViewInfo() As ViewInfo.GridViewInfo
            ' Always Nothing, whereas DevExpress returns the view's GridViewInfo with its row and
            ' column layout, so callers here must allow for Nothing.
            Return Nothing
        End Function

        Private Sub Hook(table As DataGridView)
            If _hooked Is table Then Return
            _hooked = table
            AddHandler table.ColumnHeaderMouseClick, AddressOf HeaderClicked
            AddHandler table.MouseUp, AddressOf TableMouseUp
            AddHandler table.Paint, Sub() If OptionsDiffer(table) Then table.BeginInvoke(New Action(Sub() ApplyOptions(table)))
        End Sub

        Private Function VisibleColumns() As List(Of GridColumn)
            Return Columns.Where(Function(c) c.Visible).ToList
        End Function

        Private Sub HeaderClicked(sender As Object, e As DataGridViewCellMouseEventArgs)
            If e.Button <> MouseButtons.Left Then Return
            Dim column = VisibleColumns()(e.ColumnIndex)
            Dim current = SortInfo.FirstOrDefault(Function(s) s.Column Is column)
            Dim order = If(current IsNot Nothing AndAlso current.SortOrder = DevExpress.Data.ColumnSortOrder.Ascending, DevExpress.Data.ColumnSortOrder.Descending, DevExpress.Data.ColumnSortOrder.Ascending)
            SortInfo.ClearAndAddRange({New GridColumnSortInfo(column, order)})
        End Sub

        ''' <summary>A right click offers the column's sort, unless PopupMenuShowing refuses it.</summary>
        Private Sub TableMouseUp(sender As Object, e As MouseEventArgs)
            If e.Button <> MouseButtons.Right Then Return
            Dim hit = _hooked.HitTest(e.X, e.Y)
            ' Any right click inside a column, on a cell as well as the header, offers the sort
            ' menu; DevExpress shows its column menu only for headers, and its menu has more
            ' items.
            Dim column = If(hit.ColumnIndex >= 0, VisibleColumns()(hit.ColumnIndex), Nothing)
            Dim args As New PopupMenuShowingEventArgs With {.Column = column}
            RaiseEvent PopupMenuShowing(Me, args)
            If Not args.Allow OrElse column Is Nothing Then Return
            Dim menu As New ContextMenuStrip
            menu.Items.Add("Sort Ascending", Nothing, Sub() SortInfo.ClearAndAddRange({New GridColumnSortInfo(column, DevExpress.Data.ColumnSortOrder.Ascending)}))
            menu.Items.Add("Sort Descending", Nothing, Sub() SortInfo.ClearAndAddRange({New GridColumnSortInfo(column, DevExpress.Data.ColumnSortOrder.Descending)}))
            menu.Items.Add("Clear Sorting", Nothing, Sub() SortInfo.ClearAndAddRange({}))
            menu.Show(_hooked, e.Location)
        End Sub

        Private Function OptionsDiffer(table As DataGridView) As Boolean
            Return table.RowHeadersVisible <> OptionsView.ShowIndicator OrElse
                (table.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill) <> OptionsView.ColumnAutoWidth OrElse
                (table.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D) <> (BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Style3D) OrElse
                (Not Appearance.Empty.BackColor.IsEmpty AndAlso table.BackgroundColor <> Appearance.Empty.BackColor)
        End Function

        Private Sub ApplyOptions(table As DataGridView)
            table.RowHeadersVisible = OptionsView.ShowIndicator
            table.AutoSizeColumnsMode = If(OptionsView.ColumnAutoWidth, DataGridViewAutoSizeColumnsMode.Fill, DataGridViewAutoSizeColumnsMode.None)
            table.ColumnHeadersHeightSizeMode = If(OptionsView.ColumnHeaderAutoHeight = DefaultBoolean.True, DataGridViewColumnHeadersHeightSizeMode.AutoSize, DataGridViewColumnHeadersHeightSizeMode.EnableResizing)
            table.ColumnHeadersDefaultCellStyle.WrapMode = If(OptionsView.ColumnHeaderAutoHeight = DefaultBoolean.True, DataGridViewTriState.True, DataGridViewTriState.NotSet)
            table.MultiSelect = OptionsSelection.MultiSelect
            table.SelectionMode = If(OptionsSelection.MultiSelectMode = GridMultiSelectMode.CellSelect, DataGridViewSelectionMode.CellSelect, DataGridViewSelectionMode.FullRowSelect)
            table.AllowUserToOrderColumns = OptionsCustomization.AllowColumnMoving
            table.BorderStyle = If(BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Style3D, System.Windows.Forms.BorderStyle.Fixed3D, System.Windows.Forms.BorderStyle.FixedSingle)
            If Not Appearance.Empty.BackColor.IsEmpty Then table.BackgroundColor = Appearance.Empty.BackColor
            With Appearance.HeaderPanel
                If Not .BackColor.IsEmpty OrElse Not .ForeColor.IsEmpty Then table.EnableHeadersVisualStyles = False
                If Not .BackColor.IsEmpty Then table.ColumnHeadersDefaultCellStyle.BackColor = .BackColor
                If Not .ForeColor.IsEmpty Then table.ColumnHeadersDefaultCellStyle.ForeColor = .ForeColor
                If .TextOptions.HAlignment = HorzAlignment.Center Then table.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            End With
        End Sub

        Protected Overrides Sub ShowRows(rows As List(Of DataRow))
            If GridControl Is Nothing Then Return
            Dim table = GridControl.Table
            Hook(table)
            ApplyOptions(table)
            Dim columns = VisibleColumns()
            table.SuspendLayout()
            table.Rows.Clear()
            table.Columns.Clear()
            For Each c In columns
                Dim col As New DataGridViewTextBoxColumn With {.HeaderText = c.Caption, .Name = c.FieldName, .Width = c.Width, .SortMode = DataGridViewColumnSortMode.Programmatic}
                ' Of each column's AppearanceCell only BackColor and a Center or Far alignment
                ' reach the grid; its ForeColor and Font are ignored here, unlike DevExpress.
                If Not c.AppearanceCell.BackColor.IsEmpty Then col.DefaultCellStyle.BackColor = c.AppearanceCell.BackColor
                Select Case c.AppearanceCell.TextOptions.HAlignment
                    Case HorzAlignment.Center : col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    Case HorzAlignment.Far : col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End Select
                Dim sort = SortInfo.FirstOrDefault(Function(s) s.Column Is c)
                If sort IsNot Nothing Then col.HeaderCell.SortGlyphDirection = If(sort.SortOrder = DevExpress.Data.ColumnSortOrder.Descending, SortOrder.Descending, SortOrder.Ascending)
                table.Columns.Add(col)
            Next
            For handle = 0 To rows.Count - 1
                Dim texts = columns.Select(Function(c) CObj(GetRowCellDisplayText(handle, c))).ToArray
                Dim index = table.Rows.Add(texts)
                Dim style As New RowStyleEventArgs(handle)
                ' RowStyle is raised only while rows are rebuilt, not on each repaint as in
                ' DevExpress, so a changed row colour shows after LayoutChanged or a data change;
                ' only its BackColor and ForeColor are applied.
                RaiseEvent RowStyle(Me, style)
                If Not style.Appearance.BackColor.IsEmpty Then table.Rows(index).DefaultCellStyle.BackColor = style.Appearance.BackColor
                If Not style.Appearance.ForeColor.IsEmpty Then table.Rows(index).DefaultCellStyle.ForeColor = style.Appearance.ForeColor
            Next
            table.ResumeLayout()
            ShowPosition()
        End Sub

        Protected Overrides Sub ShowPosition()
            If GridControl Is Nothing Then Return
            Dim table = GridControl.Table
            If table.Rows.Count = 0 OrElse table.Columns.Count = 0 Then Return
            If TopRowIndex >= 0 AndAlso TopRowIndex < table.Rows.Count AndAlso table.IsHandleCreated Then table.FirstDisplayedScrollingRowIndex = TopRowIndex
            If FocusedRowHandle >= 0 AndAlso FocusedRowHandle < table.Rows.Count Then
                table.ClearSelection()
                table.Rows(FocusedRowHandle).Selected = True
            End If
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Views.Grid.ViewInfo
    Public Class GridCellInfo
        Public Property Column As GridColumn
        Public Property Bounds As Rectangle
        Public Property CellValue As Object
        Public Property Appearance As New AppearanceObject
    End Class

    Public Class GridRowInfo
        Public Property RowHandle As Integer
        Public Property RowState As GridRowCellState
        Public Property Bounds As Rectangle
    End Class

    Public Class GridDataRowInfo
        Inherits GridRowInfo
        Public ReadOnly Property Cells As New List(Of GridCellInfo)
    End Class

    Public Class GridViewInfo
        Public ReadOnly Property RowsInfo As New List(Of GridRowInfo)
        Public ReadOnly Property ColumnsInfo As New List(Of DevExpress.XtraGrid.Drawing.GridColumnInfoArgs)
        Public Property Bounds As Rectangle
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Drawing
    Public Class GridColumnInfoArgs
        Inherits DevExpress.Utils.Drawing.ObjectInfoArgs
        Public Property Caption As String = ""
        Public Property CaptionRect As Rectangle
        Public Property Appearance As New AppearanceObject
        Public ReadOnly Property InnerElements As New List(Of DevExpress.Utils.Drawing.DrawElementInfo)
    End Class
End Namespace
