' Stand-in for DevExpress XtraGrid (GridControl, GridView, GridColumn and their event arguments):
' only the members MiniCAD calls, written on a WinForms DataGridView. Not DevExpress code.
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid

Namespace DevExpress.Utils
    Public Enum FormatType
        None
        Numeric
        DateTime
        Custom
    End Enum

    Public Class FormatInfo
        Public Property FormatType As FormatType
        Public Property FormatString As String = ""

        Public Function GetDisplayText(value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            If FormatType = FormatType.None OrElse String.IsNullOrEmpty(FormatString) Then Return Convert.ToString(value)
            Return String.Format("{0:" & FormatString & "}", value)
        End Function
    End Class

    Public Class AppearanceObject
        Public Property Font As Font
        Public Property BackColor As Color
        Public Property BackColor2 As Color
        Public Property ForeColor As Color
    End Class
End Namespace

Namespace DevExpress.LookAndFeel
    Public Class UserLookAndFeel
        Implements IDisposable

        Public Sub New(owner As Object)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public ReadOnly Property SkinName As String = ""

        ''' <summary>
        ''' Only stores the name and changes nothing in how the grid looks, whereas DevExpress
        ''' applies the named skin to the control.
        ''' </summary>
        Public Sub SetSkinStyle(skinName As String)
            _SkinName = skinName
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraGrid
    ''' <summary>The grid control: a DataGridView whose columns and events come from its MainView.</summary>
    Public Class GridControl
        Inherits DataGridView

        Public Sub New()
            AllowUserToAddRows = False
            AllowUserToDeleteRows = False
            ' Columns come only from the view's GridColumn list, and
            ' OptionsBehavior.AutoPopulateColumns is never read. A view with no columns therefore
            ' shows an empty grid, where DevExpress would create columns from the data source's
            ' fields.
            AutoGenerateColumns = False
        End Sub

        Public Property MainView As GridView
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel(Me)

        Public Shadows Property DataSource As Object
            Get
                Return MyBase.DataSource
            End Get
            Set(value As Object)
                ' The DataGridView columns are rebuilt from the view only here. Columns or options
                ' changed after binding show only once DataSource is set again, while DevExpress
                ' applies such changes at once.
                If MainView IsNot Nothing Then MainView.ApplyLayout()
                MyBase.DataSource = value
            End Set
        End Property

        Public Sub RefreshDataSource()
            If MyBase.DataSource Is Nothing Then Return
            Dim cm = TryCast(BindingContext(MyBase.DataSource), CurrencyManager)
            If cm IsNot Nothing Then cm.Refresh()
            Invalidate()
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Columns
    Public Class GridColumn
        Public Property FieldName As String = ""
        Public Property Caption As String = ""
        Public Property Visible As Boolean
        Public Property VisibleIndex As Integer = -1
        Public Property Width As Integer = 75
        Public Property MinWidth As Integer = 20
        Public ReadOnly Property DisplayFormat As New FormatInfo()
    End Class

    Public Class GridColumnCollection
        Inherits List(Of GridColumn)
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Views.Base
    Public Class CustomColumnDisplayTextEventArgs
        Inherits EventArgs
        Public Sub New(column As GridColumn, value As Object, displayText As String, listSourceRowIndex As Integer)
            Me.Column = column : Me.Value = value : Me.DisplayText = displayText : Me.ListSourceRowIndex = listSourceRowIndex
        End Sub
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property Value As Object
        Public ReadOnly Property ListSourceRowIndex As Integer
        Public Property DisplayText As String
    End Class

    Public Class CellValueChangedEventArgs
        Inherits EventArgs
        Public Sub New(rowHandle As Integer, column As GridColumn, value As Object)
            Me.RowHandle = rowHandle : Me.Column = column : Me.Value = value
        End Sub
        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property Value As Object
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Views.Grid
    Public Enum GridMultiSelectMode
        RowSelect
        CellSelect
        CheckBoxRowSelect
    End Enum

    Public Class GridOptionsView
        Public Property ShowGroupPanel As Boolean = True
        Public Property ShowIndicator As Boolean = True
        Public Property ShowColumnHeaders As Boolean = True
        Public Property RowAutoHeight As Boolean
        Public Property ColumnAutoWidth As Boolean = True
    End Class

    Public Class GridOptionsSelection
        Public Property EnableAppearanceFocusedCell As Boolean = True
        Public Property MultiSelect As Boolean
        Public Property MultiSelectMode As GridMultiSelectMode
    End Class

    Public Class GridOptionsBehavior
        Public Property AutoPopulateColumns As Boolean = True
    End Class

    Public Class RowCellStyleEventArgs
        Inherits EventArgs
        Public Sub New(rowHandle As Integer, column As GridColumn, appearance As AppearanceObject)
            Me.RowHandle = rowHandle : Me.Column = column : Me.Appearance = appearance
        End Sub
        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property Appearance As AppearanceObject
    End Class

    Public Class GridHitInfo
        Public Property InRow As Boolean
        Public Property RowHandle As Integer = -1
    End Class

    ''' <summary>The view: columns, options and events of a GridControl, raised from the DataGridView's own.</summary>
    Public Class GridView
        Private ReadOnly _grid As GridControl

        Public Sub New(grid As GridControl)
            _grid = grid
            AddHandler grid.CellFormatting, AddressOf OnCellFormatting
            AddHandler grid.CellBeginEdit, Sub(s, e)
                                               Dim args As New CancelEventArgs()
                                               RaiseEvent ShowingEditor(Me, args)
                                               e.Cancel = args.Cancel
                                           End Sub
            AddHandler grid.CellValueChanged, Sub(s, e)
                                                  If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
                                                      RaiseEvent CellValueChanged(Me, New CellValueChangedEventArgs(e.RowIndex, ColumnAt(e.ColumnIndex), grid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value))
                                                  End If
                                              End Sub
            AddHandler grid.MouseDown, Sub(s, e) RaiseEvent MouseDown(Me, e)
            AddHandler grid.MouseMove, Sub(s, e) RaiseEvent MouseMove(Me, e)
            AddHandler grid.MouseUp, Sub(s, e) RaiseEvent MouseUp(Me, e)
            AddHandler grid.DoubleClick, Sub(s, e) RaiseEvent DoubleClick(Me, e)
        End Sub

        Public ReadOnly Property Columns As New GridColumnCollection()
        Public ReadOnly Property OptionsView As New GridOptionsView()
        Public ReadOnly Property OptionsSelection As New GridOptionsSelection()
        Public ReadOnly Property OptionsBehavior As New GridOptionsBehavior()

        Public Event RowCellStyle As EventHandler(Of RowCellStyleEventArgs)
        Public Event CustomColumnDisplayText As EventHandler(Of CustomColumnDisplayTextEventArgs)
        Public Event ShowingEditor As CancelEventHandler
        Public Event CellValueChanged As EventHandler(Of CellValueChangedEventArgs)
        Public Event MouseDown As MouseEventHandler
        Public Event MouseMove As MouseEventHandler
        Public Event MouseUp As MouseEventHandler
        Public Event DoubleClick As EventHandler

        ''' <summary>Builds the grid's columns and look from the view's columns and options.</summary>
        Friend Sub ApplyLayout()
            _grid.Columns.Clear()
            ' A column shows only when Visible is True, and VisibleIndex merely orders the shown
            ' ones. In DevExpress the two are tied, and a VisibleIndex of -1 means hidden.
            For Each col In Columns.Where(Function(c) c.Visible).OrderBy(Function(c) c.VisibleIndex)
                Dim gc As New DataGridViewTextBoxColumn With {
                    .DataPropertyName = col.FieldName, .Name = col.FieldName, .HeaderText = col.Caption,
                    .Width = col.Width, .MinimumWidth = Math.Max(2, col.MinWidth), .Tag = col}
                _grid.Columns.Add(gc)
            Next
            _grid.ColumnHeadersVisible = OptionsView.ShowColumnHeaders
            _grid.RowHeadersVisible = OptionsView.ShowIndicator
            _grid.MultiSelect = OptionsSelection.MultiSelect
            ' Selection is always whole rows whatever MultiSelectMode says, and ShowGroupPanel is
            ' never read, so no group panel appears as it would in DevExpress.
            _grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            If OptionsView.ColumnAutoWidth Then _grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            If OptionsView.RowAutoHeight Then
                _grid.DefaultCellStyle.WrapMode = DataGridViewTriState.True
                _grid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            End If
            ' Room for the larger fonts the row style event may set.
            _grid.RowTemplate.Height = _grid.Font.Height * 2
        End Sub

        Private Function ColumnAt(index As Integer) As GridColumn
            Return TryCast(_grid.Columns(index).Tag, GridColumn)
        End Function

        Private Sub OnCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
            Dim col = ColumnAt(e.ColumnIndex)
            If col Is Nothing Then Return
            Dim textArgs As New CustomColumnDisplayTextEventArgs(col, e.Value, col.DisplayFormat.GetDisplayText(e.Value), e.RowIndex)
            RaiseEvent CustomColumnDisplayText(Me, textArgs)
            e.Value = textArgs.DisplayText
            e.FormattingApplied = True
            Dim app As New AppearanceObject With {
                .Font = If(e.CellStyle.Font, _grid.Font), .BackColor = e.CellStyle.BackColor,
                .BackColor2 = e.CellStyle.BackColor, .ForeColor = e.CellStyle.ForeColor}
            RaiseEvent RowCellStyle(Me, New RowCellStyleEventArgs(e.RowIndex, col, app))
            ' A BackColor2 set by a RowCellStyle handler is dropped, because cells here are drawn
            ' without the gradient DevExpress paints from it.
            e.CellStyle.Font = app.Font
            e.CellStyle.BackColor = app.BackColor
            e.CellStyle.ForeColor = app.ForeColor
            If Not OptionsSelection.EnableAppearanceFocusedCell Then
                e.CellStyle.SelectionBackColor = ControlPaint.Dark(app.BackColor, 0.1F)
                e.CellStyle.SelectionForeColor = app.ForeColor
            End If
        End Sub

        ''' <summary>
        ''' The handle is used directly as an index into the bound IList, and a source that is not
        ''' an IList gives Nothing. In DevExpress a handle is a view position that GetRow maps to
        ''' its data row, with negative handles for group rows.
        ''' </summary>
        Public Function GetRow(rowHandle As Integer) As Object
            Dim list = TryCast(_grid.DataSource, IList)
            If list Is Nothing OrElse rowHandle < 0 OrElse rowHandle >= list.Count Then Return Nothing
            Return list(rowHandle)
        End Function

        Public Property FocusedRowHandle As Integer
            Get
                Return If(_grid.CurrentCell Is Nothing, -1, _grid.CurrentCell.RowIndex)
            End Get
            Set(value As Integer)
                If value < 0 OrElse value >= _grid.Rows.Count OrElse _grid.Columns.Count = 0 Then Return
                _grid.CurrentCell = _grid.Rows(value).Cells(0)
            End Set
        End Property

        Public ReadOnly Property FocusedColumn As GridColumn
            Get
                Return If(_grid.CurrentCell Is Nothing, Nothing, ColumnAt(_grid.CurrentCell.ColumnIndex))
            End Get
        End Property

        Public Function GetFocusedRow() As Object
            Return GetRow(FocusedRowHandle)
        End Function

        Public Function GetSelectedRows() As Integer()
            Return _grid.SelectedRows.Cast(Of DataGridViewRow)().Select(Function(r) r.Index).OrderBy(Function(i) i).ToArray()
        End Function

        Public Function CalcHitInfo(pt As Point) As GridHitInfo
            Dim h = _grid.HitTest(pt.X, pt.Y)
            Return New GridHitInfo With {.InRow = h.RowIndex >= 0, .RowHandle = h.RowIndex}
        End Function
    End Class
End Namespace
