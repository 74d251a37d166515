' Stand-in for the Janus GridEX (see Common.vb): a DataGridView that shows the rows of its DataSource
' in the columns its layout lists, with unbound check box columns, value lists and one filter.
Imports System.ComponentModel
Imports Janus.Windows.Common

Namespace Janus.Windows.GridEX

    Public Enum FilterMode
        Automatic
    End Enum

    Public Enum FilterRowButtonStyle
        ConditionOperatorDropDown
    End Enum

    Public Enum ColumnCompareTarget
        Text
    End Enum

    Public Enum GroupInterval
        Value
    End Enum

    Public Enum ConditionOperator
        Equal
    End Enum

    ''' <summary>
    ''' LayoutString lists one column a line as Key;Caption, or Key;Caption;CheckBox for an unbound
    ''' check box column.
    ''' </summary>
    Public Class GridEXLayout
        ''' <summary>
        ''' This stub reads LayoutString as plain lines; Janus keeps a grid layout as XML, which is
        ''' not split into columns this way.
        ''' </summary>
        Public Property LayoutString As String
    End Class

    Public Class GridEXValueListItemCollection
        Private ReadOnly m_Items As New List(Of KeyValuePair(Of Object, String))

        Public Sub Add(ByVal value As Object, ByVal text As String)
            m_Items.Add(New KeyValuePair(Of Object, String)(value, text))
        End Sub

        ''' <summary>
        ''' The list's text for a code, or the code itself when the list lacks it.
        ''' </summary>
        Friend Function TextFor(ByVal value As Object) As Object
            For Each Entry As KeyValuePair(Of Object, String) In m_Items
                If Convert.ToString(Entry.Key) = Convert.ToString(value) Then
                    Return Entry.Value
                End If
            Next
            Return value
        End Function
    End Class

    Public Class GridEXColumn
        Implements IKeyed

        Public Property Key As String Implements IKeyed.Key
        Public Property Caption As String
        Public Property HasValueList As Boolean
        Public ReadOnly Property ValueList As New GridEXValueListItemCollection
        Public Property CompareTarget As ColumnCompareTarget
        Public Property DefaultGroupInterval As GroupInterval
        Friend Property IsCheckBox As Boolean
    End Class

    Public Class GridEXFilterCondition
        Public ReadOnly Property Column As GridEXColumn
        Public ReadOnly Property ConditionOperator As ConditionOperator
        Public ReadOnly Property Value As Object

        Public Sub New(ByVal column As GridEXColumn, ByVal conditionOperator As ConditionOperator, ByVal value As Object)
            Me.Column = column
            Me.ConditionOperator = conditionOperator
            Me.Value = value
        End Sub
    End Class

    Public Class GridEXTable
        Private ReadOnly m_Grid As GridEX

        Public ReadOnly Property Columns As New KeyedList(Of GridEXColumn)
        Public ReadOnly Property Groups As New List(Of Object)

        Friend Sub New(ByVal grid As GridEX)
            m_Grid = grid
        End Sub

        ''' <summary>
        ''' Lists only the rows that meet the condition, in place of any earlier filter.
        ''' </summary>
        Public Sub ApplyFilter(ByVal condition As GridEXFilterCondition)
            m_Grid.SetFilter(condition)
        End Sub
    End Class

    Public Class GridEXCell
        Private ReadOnly m_Row As GridEXRow
        Private ReadOnly m_Key As String

        Friend Sub New(ByVal row As GridEXRow, ByVal key As String)
            m_Row = row
            m_Key = key
        End Sub

        ''' <summary>
        ''' An unbound column's value is kept by the row; any other is the data row's column.
        ''' </summary>
        Public Property Value As Object
            Get
                If m_Row.IsUnbound(m_Key) Then
                    Dim Stored As Object = Nothing
                    m_Row.Unbound.TryGetValue(m_Key, Stored)
                    Return Stored
                End If
                Return m_Row.DataRow(m_Key)
            End Get
            Set(ByVal value As Object)
                If m_Row.IsUnbound(m_Key) Then
                    m_Row.Unbound(m_Key) = value
                Else
                    m_Row.DataRow(m_Key) = value
                End If
                m_Row.Grid.ShowCell(m_Row, m_Key)
            End Set
        End Property
    End Class

    Public Class GridEXRow
        Friend ReadOnly Grid As GridEX
        Friend ReadOnly DataRow As DataRow
        Friend ReadOnly Unbound As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal grid As GridEX, ByVal dataRow As DataRow)
            Me.Grid = grid
            Me.DataRow = dataRow
            For Each Column As GridEXColumn In grid.RootTable.Columns
                If Column.IsCheckBox Then
                    Unbound(Column.Key) = False
                End If
            Next
        End Sub

        Friend Function IsUnbound(ByVal key As String) As Boolean
            Dim Column As GridEXColumn = Grid.RootTable.Columns(key)
            Return Column IsNot Nothing AndAlso Column.IsCheckBox
        End Function

        Public ReadOnly Property Cells(ByVal key As String) As GridEXCell
            Get
                Return New GridEXCell(Me, key)
            End Get
        End Property
    End Class

    Public Class GridEX
        Inherits Control
        Implements ISupportInitialize

        Private ReadOnly m_View As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
        Private ReadOnly m_Rows As New List(Of GridEXRow)
        Private ReadOnly m_Listed As New List(Of GridEXRow)
        Private m_Filter As GridEXFilterCondition
        Private m_Layout As GridEXLayout

        Public ReadOnly Property RootTable As GridEXTable
        ''' <summary>
        ''' Setting DataSource lists no rows here; rows appear only when Refetch runs, whereas Janus
        ''' binds and shows the source's rows as soon as it is set.
        ''' </summary>
        Public Property DataSource As Object
        Public Property FilterMode As FilterMode
        Public Property FilterRowButtonStyle As FilterRowButtonStyle

        Public Sub New()
            RootTable = New GridEXTable(Me)
            Controls.Add(m_View)
            AddHandler m_View.CurrentCellDirtyStateChanged, Sub() m_View.CommitEdit(DataGridViewDataErrorContexts.Commit)
            AddHandler m_View.CellValueChanged, AddressOf OnCellValueChanged
            AddHandler m_View.CellFormatting, AddressOf OnCellFormatting
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public Property ColumnAutoResize As Boolean
            Get
                Return m_View.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            End Get
            Set(ByVal value As Boolean)
                m_View.AutoSizeColumnsMode = If(value, DataGridViewAutoSizeColumnsMode.Fill, DataGridViewAutoSizeColumnsMode.None)
            End Set
        End Property

        ''' <summary>
        ''' Makes the root table's columns from the layout's lines.
        ''' </summary>
        Public Property DesignTimeLayout As GridEXLayout
            Get
                Return m_Layout
            End Get
            Set(ByVal value As GridEXLayout)
                m_Layout = value
                RootTable.Columns.Clear()
                m_View.Columns.Clear()
                For Each Line As String In value.LayoutString.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                    Dim Parts As String() = Line.Trim.Split(";"c)
                    Dim Column As New GridEXColumn With {.Key = Parts(0), .Caption = If(Parts.Length > 1, Parts(1), Parts(0)), .IsCheckBox = Parts.Length > 2 AndAlso Parts(2) = "CheckBox"}
                    RootTable.Columns.Add(Column)
                    Dim ViewColumn As DataGridViewColumn = If(Column.IsCheckBox, New DataGridViewCheckBoxColumn(), New DataGridViewTextBoxColumn())
                    ViewColumn.Name = Column.Key
                    ViewColumn.HeaderText = Column.Caption
                    ViewColumn.ReadOnly = Not Column.IsCheckBox
                    ViewColumn.SortMode = DataGridViewColumnSortMode.NotSortable
                    m_View.Columns.Add(ViewColumn)
                Next
            End Set
        End Property

        ''' <summary>
        ''' Reads the rows of DataSource (a DataTable or a DataView) again.
        ''' </summary>
        Public Sub Refetch()
            m_Rows.Clear()
            ' A DataView is copied with ToTable, so cell edits on a DataView source change the
            ' copy and not the view's table, unlike a bound Janus grid, which writes to its
            ' source.
            Dim Table As DataTable = If(TypeOf DataSource Is DataView, DirectCast(DataSource, DataView).ToTable(), DirectCast(DataSource, DataTable))
            If Table IsNot Nothing Then
                For Each Data As DataRow In Table.Rows
                    m_Rows.Add(New GridEXRow(Me, Data))
                Next
            End If
            ShowRows()
        End Sub

        Public ReadOnly Property RowCount As Integer
            Get
                Return m_Listed.Count
            End Get
        End Property

        ''' <summary>
        ''' The position of CurrentRow among the listed rows.
        ''' </summary>
        Public Property Row As Integer

        Public ReadOnly Property CurrentRow As GridEXRow
            Get
                If Row >= 0 AndAlso Row < m_Listed.Count Then
                    Return m_Listed(Row)
                End If
                Return Nothing
            End Get
        End Property

        Public Sub RemoveFilters()
            SetFilter(Nothing)
        End Sub

        Friend Sub SetFilter(ByVal condition As GridEXFilterCondition)
            m_Filter = condition
            ShowRows()
        End Sub

        Private Function Listed(ByVal row As GridEXRow) As Boolean
            If m_Filter Is Nothing Then
                Return True
            End If
            Dim Value As Object = row.Cells(m_Filter.Column.Key).Value
            Return Value IsNot Nothing AndAlso Not IsDBNull(Value) AndAlso Convert.ToString(Value) = Convert.ToString(m_Filter.Value)
        End Function

        Private Sub ShowRows()
            m_Listed.Clear()
            m_Listed.AddRange(m_Rows.FindAll(AddressOf Listed))
            m_View.Rows.Clear()
            For Each Shown As GridEXRow In m_Listed
                m_View.Rows.Add()
                For Each Column As GridEXColumn In RootTable.Columns
                    ShowCell(Shown, Column.Key)
                Next
            Next
            If Row >= m_Listed.Count Then
                Row = 0
            End If
        End Sub

        Friend Sub ShowCell(ByVal row As GridEXRow, ByVal key As String)
            Dim Index As Integer = m_Listed.IndexOf(row)
            Dim Column As GridEXColumn = RootTable.Columns(key)
            If Index < 0 OrElse Column Is Nothing Then
                Exit Sub
            End If
            Dim Value As Object = If(Column.IsCheckBox OrElse row.DataRow.Table.Columns.Contains(key), row.Cells(key).Value, Nothing)
            m_View.Rows(Index).Cells(Column.Key).Value = Value
        End Sub

        ''' <summary>
        ''' A column with a value list shows the list's text for the code the cell holds.
        ''' </summary>
        Private Sub OnCellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
            Dim Column As GridEXColumn = RootTable.Columns(m_View.Columns(e.ColumnIndex).Name)
            If Column IsNot Nothing AndAlso Column.HasValueList Then
                e.Value = Column.ValueList.TextFor(e.Value)
                e.FormattingApplied = True
            End If
        End Sub

        Private Sub OnCellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
            If e.RowIndex < 0 OrElse e.RowIndex >= m_Listed.Count Then
                Exit Sub
            End If
            Dim Column As GridEXColumn = RootTable.Columns(m_View.Columns(e.ColumnIndex).Name)
            If Column IsNot Nothing AndAlso Column.IsCheckBox Then
                m_Listed(e.RowIndex).Unbound(Column.Key) = m_View.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
            End If
        End Sub
    End Class

End Namespace
