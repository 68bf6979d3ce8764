' Stand-in for the Infragistics Windows Forms grid's parts (Infragistics.Win.UltraWinGrid): layout, bands, columns, rows, cells, filters and event data.
Namespace Infragistics.Win.UltraWinGrid

#Region " Enums "

    ''' <summary>
    ''' Only some of the Infragistics action names exist in this enum, and the same holds for the
    ''' enums below. Their numeric values are this stub's own.
    ''' </summary>
    Public Enum UltraGridAction
        EnterEditMode
        ExitEditMode
        BelowCellActivateAllowingEdit
        Cut
        Copy
        Paste
        Undo
        Redo
    End Enum

    Public Enum CellClickAction
        EditAndSelectText
        CellSelect
    End Enum

    Public Enum SelectType
        [Default]
        None
        Extended
    End Enum

    Public Enum UpdateMode
        OnRowChangeOrLostFocus
    End Enum

    Public Enum AllowAddNew
        No
    End Enum

    <Flags()>
    Public Enum AllowMultiCellOperation
        Copy = 1
        Cut = 2
        Delete = 4
        Paste = 8
        Undo = 16
        Redo = 32
    End Enum

    Public Enum AllowRowSummaries
        [False]
    End Enum

    Public Enum HeaderClickAction
        [Default]
        SortMulti
    End Enum

    Public Enum RowSizing
        [Default]
        Free
    End Enum

    Public Enum ScrollBounds
        ScrollToFill
    End Enum

    Public Enum ScrollStyle
        Immediate
    End Enum

    Public Enum PerformAutoSizeType
        VisibleRows
    End Enum

    Public Enum AutoResizeColumnWidthOptions
        All
    End Enum

    ''' <summary>
    ''' Only AllowEdit and Disabled exist here. Infragistics also has ActivateOnly and NoEdit.
    ''' </summary>
    Public Enum Activation
        AllowEdit
        Disabled
    End Enum

#End Region

#Region " Layout "

    ''' <summary>The grid's layout: style settings, overrides, the band, value lists and the main UI element.</summary>
    Public Class UltraGridLayout

        Public Property Appearance As New Appearance
        Public Property BorderStyle As UIElementBorderStyle
        Public Property CaptionVisible As DefaultableBoolean
        Public ReadOnly Property GroupByBox As New GroupByBox
        Public Property MaxColScrollRegions As Integer
        Public Property MaxRowScrollRegions As Integer
        Public Property ScrollBounds As ScrollBounds
        Public Property ScrollStyle As ScrollStyle
        Public Property UseFixedHeaders As Boolean
        Public ReadOnly Property Override As UltraGridOverride
        ''' <summary>
        ''' Here Bands is a one-element array built in the constructor, so Bands(0) is always the
        ''' only band. In Infragistics it is a BandsCollection that can also hold child bands.
        ''' </summary>
        Public ReadOnly Property Bands As UltraGridBand()
        Public ReadOnly Property ValueLists As New ValueListsCollection
        Public ReadOnly Property UIElement As UIElement

        Friend Sub New(ByVal rzGrid As UltraGrid)
            Override = New UltraGridOverride(rzGrid)
            Bands = {New UltraGridBand(rzGrid)}
            UIElement = New UIElement(rzGrid, Nothing)
        End Sub

    End Class

    Public Class GroupByBox
        Public Property Appearance As New Appearance
        Public Property BandLabelAppearance As New Appearance
        Public Property BorderStyle As UIElementBorderStyle
        Public Property PromptAppearance As New Appearance
    End Class

    ''' <summary>
    ''' Behaviour and style settings of the layout or of the band. RowSelectors, RowSizing and
    ''' SelectTypeCell take effect at once; the others are read when the user acts, or only style.
    ''' </summary>
    Public Class UltraGridOverride

        Private ReadOnly mzGrid As UltraGrid
        Private mzRowSelectors As DefaultableBoolean
        Private mzRowSizing As RowSizing
        Private mzSelectTypeCell As SelectType

        Public Property ActiveCellAppearance As New Appearance
        Public Property AllowAddNew As AllowAddNew
        Public Property AllowDelete As DefaultableBoolean
        Public Property AllowMultiCellOperations As AllowMultiCellOperation
        Public Property AllowRowFiltering As DefaultableBoolean
        Public Property AllowRowSummaries As AllowRowSummaries
        Public Property AllowUpdate As DefaultableBoolean
        Public Property BorderStyleCell As UIElementBorderStyle
        Public Property BorderStyleRow As UIElementBorderStyle
        Public Property CardAreaAppearance As New Appearance
        Public Property CellAppearance As New Appearance
        Public Property CellClickAction As CellClickAction
        Public Property CellPadding As Integer
        Public Property GroupByRowAppearance As New Appearance
        Public Property HeaderAppearance As New Appearance
        Public Property HeaderClickAction As HeaderClickAction
        Public Property HeaderStyle As HeaderStyle
        Public Property RowAppearance As New Appearance
        Public Property RowSelectorAppearance As New Appearance
        Public Property SelectedRowAppearance As New Appearance
        Public Property SelectTypeCol As SelectType
        Public Property SelectTypeRow As SelectType
        Public Property TemplateAddRowAppearance As New Appearance

        Friend Sub New(ByVal rzGrid As UltraGrid)
            mzGrid = rzGrid
        End Sub

        Public Property RowSelectors As DefaultableBoolean
            Get
                Return mzRowSelectors
            End Get
            Set(ByVal rzValue As DefaultableBoolean)
                mzRowSelectors = rzValue
                mzGrid.ApplyOverrides()
            End Set
        End Property

        Public Property RowSizing As RowSizing
            Get
                Return mzRowSizing
            End Get
            Set(ByVal rzValue As RowSizing)
                mzRowSizing = rzValue
                mzGrid.ApplyOverrides()
            End Set
        End Property

        Public Property SelectTypeCell As SelectType
            Get
                Return mzSelectTypeCell
            End Get
            Set(ByVal rzValue As SelectType)
                mzSelectTypeCell = rzValue
                mzGrid.ApplyOverrides()
            End Set
        End Property

    End Class

    ''' <summary>The one band: its override, its columns in table order, and one filter per column.</summary>
    Public Class UltraGridBand

        Public ReadOnly Property Override As UltraGridOverride
        Public ReadOnly Property Columns As New KeyedItems(Of UltraGridColumn)
        Public ReadOnly Property ColumnFilters As New KeyedItems(Of ColumnFilter)

        Friend Sub New(ByVal rzGrid As UltraGrid)
            Override = New UltraGridOverride(rzGrid)
        End Sub

    End Class

#End Region

#Region " Columns "

    Public Class ColumnHeader

        Private ReadOnly mzGridColumn As DataGridViewColumn

        Public ReadOnly Property Appearance As Appearance

        Friend Sub New(ByVal rzGridColumn As DataGridViewColumn, ByVal rzAppearance As Appearance)
            mzGridColumn = rzGridColumn
            Appearance = rzAppearance
        End Sub

        Public Property Caption As String
            Get
                Return mzGridColumn.HeaderText
            End Get
            Set(ByVal rstrValue As String)
                mzGridColumn.HeaderText = rstrValue
            End Set
        End Property

    End Class

    ''' <summary>
    ''' One column, made from a DataColumn: Key is the column name and DataType is used to parse new
    ''' values. Format is the display format; a DateTime column without one shows the date only.
    ''' </summary>
    Public Class UltraGridColumn

        Private mstrFormat As String = ""
        Private mzCellMultiLine As DefaultableBoolean

        Friend ReadOnly Property Grid As UltraGrid
        Friend ReadOnly Property GridColumn As New DataGridViewTextBoxColumn
        Friend ReadOnly Property DataType As Type
        Public ReadOnly Property Key As String
        Public Property Tag As Object
        Public ReadOnly Property Header As ColumnHeader
        Public ReadOnly Property CellAppearance As Appearance
        Public Property MaskInput As String
        Public Property VertScrollBar As Boolean
        Public Property ValueList As ValueList
        Public Property CellActivation As Activation

        Friend Sub New(ByVal rzGrid As UltraGrid, ByVal rzDataColumn As DataColumn)
            Grid = rzGrid
            Key = rzDataColumn.ColumnName
            DataType = rzDataColumn.DataType
            GridColumn.Name = Key
            GridColumn.HeaderText = Key
            GridColumn.SortMode = DataGridViewColumnSortMode.Programmatic
            Header = New ColumnHeader(GridColumn, rzGrid.NewAppearance())
            CellAppearance = rzGrid.NewAppearance()
        End Sub

        Public Property Format As String
            Get
                Return mstrFormat
            End Get
            Set(ByVal rstrValue As String)
                mstrFormat = If(rstrValue, "")
                For Each lzRow As UltraGridRow In Grid.Rows
                    Grid.ShowValue(lzRow.Cells(Key))
                Next
            End Set
        End Property

        Public Property CellMultiLine As DefaultableBoolean
            Get
                Return mzCellMultiLine
            End Get
            Set(ByVal rzValue As DefaultableBoolean)
                mzCellMultiLine = rzValue
                GridColumn.DefaultCellStyle.WrapMode = If(rzValue = DefaultableBoolean.True, DataGridViewTriState.True, DataGridViewTriState.NotSet)
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return GridColumn.Width
            End Get
            Set(ByVal rintValue As Integer)
                GridColumn.Width = rintValue
            End Set
        End Property

        ''' <summary>Fits the width to the header and to every line of the visible rows' cell texts.</summary>
        Public Sub PerformAutoResize(ByVal rzType As PerformAutoSizeType, ByVal rzOptions As AutoResizeColumnWidthOptions)
            ' This stub ignores both arguments. It always measures the header caption and every
            ' row whose DataGridViewRow is visible, so it counts all rows not hidden by a filter,
            ' not only those scrolled into view. Infragistics uses rzType and rzOptions to choose
            ' which rows and parts to measure.
            Dim liWidth As Integer = TextRenderer.MeasureText(Header.Caption, If(Grid.ColumnHeadersDefaultCellStyle.Font, Grid.Font)).Width + 20
            For Each lzRow As UltraGridRow In Grid.Rows
                If lzRow.GridRow.Visible Then
                    For Each lstrLine As String In lzRow.Cells(Key).Text.Split(CChar(vbLf))
                        liWidth = Math.Max(liWidth, TextRenderer.MeasureText(lstrLine, Grid.Font).Width + 10)
                    Next
                End If
            Next
            Width = liWidth
        End Sub

        ''' <summary>The display text of a value in this column: "" for DBNull, Format applied.</summary>
        Friend Function FormatValue(ByVal rzValue As Object) As String
            If rzValue Is Nothing OrElse TypeOf rzValue Is DBNull Then Return ""
            Dim lstrFormat As String = mstrFormat
            If lstrFormat = "" AndAlso TypeOf rzValue Is Date Then lstrFormat = "d"
            If lstrFormat <> "" AndAlso TypeOf rzValue Is IFormattable Then
                Return DirectCast(rzValue, IFormattable).ToString(lstrFormat, Nothing)
            End If
            Return Convert.ToString(rzValue)
        End Function

    End Class

#End Region

#Region " Rows and cells "

    ''' <summary>The grid's rows in display order.</summary>
    Public Class RowsCollection

        ''' <summary>
        ''' This stub gives only Count and enumeration. The Infragistics RowsCollection can also be
        ''' indexed by position, which is why the tests build a list to reach a row by index.
        ''' </summary>
        Private ReadOnly mzGrid As UltraGrid

        Friend Sub New(ByVal rzGrid As UltraGrid)
            mzGrid = rzGrid
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mzGrid.GridRows.Count
            End Get
        End Property

        Public Iterator Function GetEnumerator() As IEnumerator(Of UltraGridRow)
            For Each lzGridRow As DataGridViewRow In mzGrid.GridRows
                Yield DirectCast(lzGridRow.Tag, UltraGridRow)
            Next
        End Function

    End Class

    ''' <summary>One row, tied to its DataRow (where committed values go) and to its DataGridViewRow.</summary>
    Public Class UltraGridRow

        Private ReadOnly mzGrid As UltraGrid

        Friend ReadOnly Property DataRow As DataRow
        Friend ReadOnly Property GridRow As DataGridViewRow
        Public ReadOnly Property Cells As New KeyedItems(Of UltraGridCell)
        Public ReadOnly Property CellAppearance As Appearance
        ''' <summary>Disabled makes every cell of the row read-only.</summary>
        Public Property Activation As Activation

        Friend Sub New(ByVal rzGrid As UltraGrid, ByVal rzDataRow As DataRow, ByVal rzGridRow As DataGridViewRow)
            mzGrid = rzGrid
            DataRow = rzDataRow
            GridRow = rzGridRow
            CellAppearance = rzGrid.NewAppearance()
            For Each lzColumn As UltraGridColumn In rzGrid.DisplayLayout.Bands(0).Columns
                Cells.Add(lzColumn.Key, New UltraGridCell(Me, lzColumn, rzGrid.NewAppearance()))
            Next
        End Sub

        ''' <summary>Never below the DataGridView's minimum row height.</summary>
        Public Property Height As Integer
            Get
                Return GridRow.Height
            End Get
            Set(ByVal rintValue As Integer)
                GridRow.Height = Math.Max(rintValue, GridRow.MinimumHeight)
            End Set
        End Property

        ''' <summary>Fits the height to the tallest cell text; multi-line columns wrap to their width.</summary>
        Public Sub PerformAutoSize()
            Dim liHeight As Integer = mzGrid.Font.Height + 9
            For Each lzCell As UltraGridCell In Cells
                If lzCell.Column.CellMultiLine = DefaultableBoolean.True AndAlso lzCell.Column.GridColumn.Visible Then
                    liHeight = Math.Max(liHeight, TextRenderer.MeasureText(lzCell.Text & " ", mzGrid.Font, New Size(Math.Max(1, lzCell.Column.Width - 6), 0), TextFormatFlags.WordBreak).Height + 9)
                End If
            Next
            Height = liHeight
        End Sub

    End Class

    ''' <summary>
    ''' One cell. Value reads the DataRow; setting it commits through the grid like an edit, raising
    ''' BeforeCellUpdate. Appearance colours win over the row's, which win over the column's.
    ''' </summary>
    Public Class UltraGridCell

        Public ReadOnly Property Row As UltraGridRow
        Public ReadOnly Property Column As UltraGridColumn
        Public ReadOnly Property Appearance As Appearance
        Public Property Tag As Object

        Friend Sub New(ByVal rzRow As UltraGridRow, ByVal rzColumn As UltraGridColumn, ByVal rzAppearance As Appearance)
            Row = rzRow
            Column = rzColumn
            Appearance = rzAppearance
        End Sub

        Friend ReadOnly Property GridCell As DataGridViewCell
            Get
                Return Row.GridRow.Cells(Column.GridColumn.Index)
            End Get
        End Property

        ''' <summary>Setting converts to the column's type and throws when that cannot be done.</summary>
        Public Property Value As Object
            Get
                Return Row.DataRow(Column.Key)
            End Get
            Set(ByVal rzValue As Object)
                Column.Grid.CommitValue(Me, rzValue)
            End Set
        End Property

        Public ReadOnly Property Text As String
            Get
                Return Column.FormatValue(Value)
            End Get
        End Property

        Public Sub Activate()
            Column.Grid.CurrentCell = GridCell
        End Sub

        Public ReadOnly Property IsInEditMode As Boolean
            Get
                Return Column.Grid.EditCell Is Me
            End Get
        End Property

        Public ReadOnly Property CanEnterEditMode As Boolean
            Get
                Return Column.CellActivation <> Activation.Disabled AndAlso Row.Activation <> Activation.Disabled
            End Get
        End Property

        Public ReadOnly Property EditorResolved As EmbeddableEditorBase
            Get
                Return Column.Grid.EditorFor(Me)
            End Get
        End Property

    End Class

    ''' <summary>The selected cells, always read from the DataGridView's own selection.</summary>
    Public Class SelectedCellsCollection

        Private ReadOnly mzGrid As UltraGrid

        Friend Sub New(ByVal rzGrid As UltraGrid)
            mzGrid = rzGrid
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mzGrid.SelectedCells.Count
            End Get
        End Property

        Public Function Contains(ByVal rzCell As UltraGridCell) As Boolean
            Return rzCell.GridCell.Selected
        End Function

        Public Sub Clear()
            mzGrid.ClearSelection()
        End Sub

        Public Sub Add(ByVal rzCell As UltraGridCell)
            rzCell.GridCell.Selected = True
        End Sub

        Public Sub AddRange(ByVal rzCells As UltraGridCell())
            For Each lzCell As UltraGridCell In rzCells
                Add(lzCell)
            Next
        End Sub

        ''' <summary>In display order: by row, then by column.</summary>
        Public Function GetEnumerator() As List(Of UltraGridCell).Enumerator
            Return mzGrid.SelectedGridCells().GetEnumerator()
        End Function

    End Class

    Public Class SelectedItems

        Public ReadOnly Property Cells As SelectedCellsCollection

        Friend Sub New(ByVal rzGrid As UltraGrid)
            Cells = New SelectedCellsCollection(rzGrid)
        End Sub

    End Class

    Public Class RowScrollRegion

        Private ReadOnly mzGrid As UltraGrid

        Friend Sub New(ByVal rzGrid As UltraGrid)
            mzGrid = rzGrid
        End Sub

        ''' <summary>Scrolls only when the row is not already fully shown.</summary>
        Public Sub ScrollRowIntoView(ByVal rzRow As UltraGridRow)
            Dim liIndex As Integer = rzRow.GridRow.Index
            If rzRow.GridRow.Visible AndAlso mzGrid.GetRowDisplayRectangle(liIndex, False).Height < rzRow.Height Then
                mzGrid.FirstDisplayedScrollingRowIndex = liIndex
            End If
        End Sub

    End Class

#End Region

#Region " Filters "

    ''' <summary>One "text equals" condition of a column filter.</summary>
    Public Class FilterCondition

        Friend ReadOnly Property CompareText As String

        Friend Sub New(ByVal rstrCompareText As String)
            CompareText = rstrCompareText
        End Sub

    End Class

    ''' <summary>A column's filter: a row passes when its cell text equals every condition's text.</summary>
    Public Class ColumnFilter

        Private ReadOnly mzConditions As New List(Of FilterCondition)

        Public ReadOnly Property Column As UltraGridColumn

        Friend Sub New(ByVal rzColumn As UltraGridColumn)
            Column = rzColumn
        End Sub

        Public ReadOnly Property FilterConditions As System.Collections.ObjectModel.ReadOnlyCollection(Of FilterCondition)
            Get
                Return mzConditions.AsReadOnly()
            End Get
        End Property

        ''' <summary>Removes every condition and shows the rows again; raises no event.</summary>
        Public Sub ClearFilterConditions()
            SetCondition(Nothing)
        End Sub

        ''' <summary>Replaces the conditions with "text equals rstrText", or with none for Nothing.</summary>
        Friend Sub SetCondition(ByVal rstrText As String)
            mzConditions.Clear()
            If rstrText IsNot Nothing Then mzConditions.Add(New FilterCondition(rstrText))
            Column.Grid.ApplyFilters()
        End Sub

        Friend Function Matches(ByVal rzRow As UltraGridRow) As Boolean
            ' Only equality of the formatted cell text is tested here. Infragistics filter
            ' conditions carry a comparison operator and a compare value, so Like, greater-than
            ' and the other operators are not imitated. With no conditions the loop never runs and
            ' every row passes.
            For Each lzCondition As FilterCondition In mzConditions
                If rzRow.Cells(Column.Key).Text <> lzCondition.CompareText Then Return False
            Next
            Return True
        End Function

    End Class

#End Region

#Region " Event data "

    Public Class BeforeCellUpdateEventArgs
        Inherits System.ComponentModel.CancelEventArgs

        Public ReadOnly Property Cell As UltraGridCell
        ''' <summary>Already converted to the column's type; DBNull for blank.</summary>
        Public ReadOnly Property NewValue As Object

        Friend Sub New(ByVal rzCell As UltraGridCell, ByVal rzNewValue As Object)
            Cell = rzCell
            NewValue = rzNewValue
        End Sub

    End Class

    Public Class DoubleClickCellEventArgs
        Inherits EventArgs

        Public ReadOnly Property Cell As UltraGridCell

        Friend Sub New(ByVal rzCell As UltraGridCell)
            Cell = rzCell
        End Sub

    End Class

    Public Class AfterRowFilterChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property Column As UltraGridColumn
        Public ReadOnly Property NewColumnFilter As ColumnFilter

        Friend Sub New(ByVal rzColumn As UltraGridColumn, ByVal rzFilter As ColumnFilter)
            Column = rzColumn
            NewColumnFilter = rzFilter
        End Sub

    End Class

#End Region

End Namespace
