' Stand-in for the Infragistics Windows Forms grid (Infragistics.Win.UltraWinGrid): a small working replacement on DataGridView.
Namespace Infragistics.Win.UltraWinGrid

    ''' <summary>
    ''' A grid over a DataTable, shown by an unbound, read-only DataGridView whose cells hold the
    ''' display texts. Editing uses an overlay control placed over the cell. Every new value (typed,
    ''' pasted, cut, undone, redone or set from code) goes through CommitValue, which raises
    ''' BeforeCellUpdate and writes to the DataRow.
    ''' </summary>
    Public Class UltraGrid
        Inherits DataGridView

        Private mzTable As DataTable
        Private mzEditCell As UltraGridCell
        Private mzEditor As Control
        Private mzSortColumn As UltraGridColumn
        Private mblnSortDescending As Boolean
        Private mzFilterMenu As ContextMenuStrip
        Private ReadOnly mzUndo As New Stack(Of List(Of CellChange))
        Private ReadOnly mzRedo As New Stack(Of List(Of CellChange))

        Public Event BeforeCellUpdate As EventHandler(Of BeforeCellUpdateEventArgs)
        Public Event DoubleClickCell As EventHandler(Of DoubleClickCellEventArgs)
        Public Event AfterRowFilterChanged As EventHandler(Of AfterRowFilterChangedEventArgs)

        Public ReadOnly Property DisplayLayout As UltraGridLayout
        Public Shadows ReadOnly Property Rows As RowsCollection
        Public ReadOnly Property Selected As SelectedItems
        Public ReadOnly Property ActiveRowScrollRegion As RowScrollRegion
        Public Property UpdateMode As UpdateMode

        Public Sub New()
            Me.ReadOnly = True
            ' This stub never offers a row for adding new records, whereas the real grid can show
            ' an add-row when its override allows adding.
            AllowUserToAddRows = False
            AllowUserToDeleteRows = False
            SelectionMode = DataGridViewSelectionMode.CellSelect
            EnableHeadersVisualStyles = False
            DisplayLayout = New UltraGridLayout(Me)
            Rows = New RowsCollection(Me)
            Selected = New SelectedItems(Me)
            ActiveRowScrollRegion = New RowScrollRegion(Me)
            ApplyOverrides()
        End Sub

#Region " Data "

        ''' <summary>A DataTable: one column per DataColumn and one row per DataRow, in the table's order.</summary>
        Public Shadows Property DataSource As Object
            Get
                Return mzTable
            End Get
            Set(ByVal rzValue As Object)
                CloseEditor(False, True)
                ' Only a DataTable is accepted here; any other source fails this cast, whereas the
                ' real UltraGrid also binds DataSets, DataViews and lists. The setter copies the
                ' table's texts once, so rows added, removed or changed in the table afterwards
                ' are not shown, unlike the real grid, which follows its data source's change
                ' notifications.
                mzTable = DirectCast(rzValue, DataTable)
                ' Everything goes into a single band; the real grid builds a further band for each
                ' related child table of a DataSet.
                Dim lzBand As UltraGridBand = DisplayLayout.Bands(0)
                MyBase.Rows.Clear()
                Columns.Clear()
                lzBand.Columns.Clear()
                lzBand.ColumnFilters.Clear()
                mzUndo.Clear()
                mzRedo.Clear()
                mzSortColumn = Nothing
                If mzTable Is Nothing Then Return
                For Each lzDataColumn As DataColumn In mzTable.Columns
                    Dim lzColumn As New UltraGridColumn(Me, lzDataColumn)
                    Columns.Add(lzColumn.GridColumn)
                    lzBand.Columns.Add(lzColumn.Key, lzColumn)
                    lzBand.ColumnFilters.Add(lzColumn.Key, New ColumnFilter(lzColumn))
                Next
                For Each lzDataRow As DataRow In mzTable.Rows
                    If lzDataRow.RowState = DataRowState.Deleted Then Continue For
                    Dim lzGridRow As DataGridViewRow = MyBase.Rows(MyBase.Rows.Add())
                    lzGridRow.Tag = New UltraGridRow(Me, lzDataRow, lzGridRow)
                    For Each lzCell As UltraGridCell In DirectCast(lzGridRow.Tag, UltraGridRow).Cells
                        ShowValue(lzCell)
                    Next
                Next
            End Set
        End Property

        Friend ReadOnly Property GridRows As DataGridViewRowCollection
            Get
                Return MyBase.Rows
            End Get
        End Property

        Friend Sub ShowValue(ByVal rzCell As UltraGridCell)
            rzCell.GridCell.Value = rzCell.Text
        End Sub

        Friend Function CellAt(ByVal rintRow As Integer, ByVal rintColumn As Integer) As UltraGridCell
            If rintRow < 0 OrElse rintColumn < 0 OrElse rintRow >= MyBase.Rows.Count Then Return Nothing
            Return DirectCast(MyBase.Rows(rintRow).Tag, UltraGridRow).Cells(rintColumn)
        End Function

        Friend Function CellFromPoint(ByVal rzPoint As Point) As UltraGridCell
            Dim lzHit As HitTestInfo = HitTest(rzPoint.X, rzPoint.Y)
            If lzHit.Type <> DataGridViewHitTestType.Cell Then Return Nothing
            Return CellAt(lzHit.RowIndex, lzHit.ColumnIndex)
        End Function

        ''' <summary>
        ''' Converts the value to the column's type (blank becomes DBNull; throws when it cannot be
        ''' converted), raises BeforeCellUpdate and, unless cancelled, writes it to the DataRow.
        ''' </summary>
        Friend Function CommitValue(ByVal rzCell As UltraGridCell, ByVal rzNewValue As Object) As Boolean
            Dim lzValue As Object = DBNull.Value
            If rzNewValue IsNot Nothing AndAlso Not TypeOf rzNewValue Is DBNull AndAlso Not "".Equals(rzNewValue) Then
                lzValue = CTypeDynamic(rzNewValue, rzCell.Column.DataType)
            End If
            Dim lzArgs As New BeforeCellUpdateEventArgs(rzCell, lzValue)
            RaiseEvent BeforeCellUpdate(Me, lzArgs)
            If lzArgs.Cancel Then Return False
            ' The value goes straight into the DataRow on every commit, and the UpdateMode
            ' property is never read; in the real grid, UpdateMode decides when edits are
            ' committed to the data source.
            rzCell.Row.DataRow(rzCell.Column.Key) = lzValue
            ShowValue(rzCell)
            Return True
        End Function

        ''' <summary>Commits user changes as one undo step; values that cannot be converted are refused in one message.</summary>
        Private Sub CommitUserChanges(ByVal rzChanges As List(Of CellChange))
            Dim lzStep As New List(Of CellChange)
            Dim lstrErrors As String = ""
            For Each lzChange As CellChange In rzChanges
                lzChange.OldValue = lzChange.Cell.Value
                Try
                    If CommitValue(lzChange.Cell, lzChange.NewValue) Then
                        lzChange.NewValue = lzChange.Cell.Value
                        lzStep.Add(lzChange)
                    End If
                Catch ex As Exception
                    ' Values that fail to convert are gathered into one message box here; the real
                    ' grid reports such failures through its CellDataError event instead.
                    lstrErrors &= ex.Message & vbCrLf
                End Try
            Next
            If lzStep.Count > 0 Then
                mzUndo.Push(lzStep)
                mzRedo.Clear()
            End If
            If lstrErrors <> "" Then MessageBox.Show(Me, lstrErrors, "Invalid value", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Sub

        ''' <summary>Moves the last step from one stack to the other, committing its old or new values again.</summary>
        Private Sub ApplyStep(ByVal rzFrom As Stack(Of List(Of CellChange)), ByVal rzTo As Stack(Of List(Of CellChange)), ByVal rblnUndo As Boolean)
            CloseEditor(True, True)
            If rzFrom.Count = 0 Then Return
            Dim lzStep As List(Of CellChange) = rzFrom.Pop()
            For Each lzChange As CellChange In lzStep
                CommitValue(lzChange.Cell, If(rblnUndo, lzChange.OldValue, lzChange.NewValue))
            Next
            rzTo.Push(lzStep)
        End Sub

#End Region

#Region " Layout and appearance "

        Friend Function NewAppearance() As Appearance
            Dim lzAppearance As New Appearance
            AddHandler lzAppearance.Changed, AddressOf AppearanceChanged
            Return lzAppearance
        End Function

        ''' <summary>Header cells take their column's header colours; cell colours come from OnCellFormatting.</summary>
        Private Sub AppearanceChanged(ByVal sender As Object, ByVal e As EventArgs)
            For Each lzColumn As UltraGridColumn In DisplayLayout.Bands(0).Columns
                Dim lzAppearance As Appearance = lzColumn.Header.Appearance
                lzColumn.GridColumn.HeaderCell.Style.BackColor = FirstColor(lzAppearance.BackColor, lzAppearance.BackColor2)
                lzColumn.GridColumn.HeaderCell.Style.ForeColor = lzAppearance.ForeColor
            Next
            Invalidate()
        End Sub

        ''' <summary>The band's RowSelectors and RowSizing win over the layout's unless Default.</summary>
        Friend Sub ApplyOverrides()
            Dim lzLayout As UltraGridOverride = DisplayLayout.Override
            Dim lzBand As UltraGridOverride = DisplayLayout.Bands(0).Override
            RowHeadersVisible = If(lzBand.RowSelectors = DefaultableBoolean.Default, lzLayout.RowSelectors, lzBand.RowSelectors) <> DefaultableBoolean.False
            AllowUserToResizeRows = If(lzBand.RowSizing = RowSizing.Default, lzLayout.RowSizing, lzBand.RowSizing) = RowSizing.Free
            MultiSelect = lzLayout.SelectTypeCell <> SelectType.None
        End Sub

        Private Shared Function FirstColor(ByVal ParamArray rzColors As Color()) As Color
            For Each lzColor As Color In rzColors
                If Not lzColor.IsEmpty Then Return lzColor
            Next
            Return Color.Empty
        End Function

        Protected Overrides Sub OnCellFormatting(ByVal e As DataGridViewCellFormattingEventArgs)
            MyBase.OnCellFormatting(e)
            Dim lzCell As UltraGridCell = CellAt(e.RowIndex, e.ColumnIndex)
            If lzCell Is Nothing Then Return
            Dim lzBack As Color = FirstColor(lzCell.Appearance.BackColor, lzCell.Row.CellAppearance.BackColor, lzCell.Column.CellAppearance.BackColor)
            Dim lzFore As Color = FirstColor(lzCell.Appearance.ForeColor, lzCell.Row.CellAppearance.ForeColor, lzCell.Column.CellAppearance.ForeColor)
            If Not lzBack.IsEmpty Then e.CellStyle.BackColor = lzBack
            If Not lzFore.IsEmpty Then e.CellStyle.ForeColor = lzFore
        End Sub

#End Region

#Region " Cells, selection and editing "

        Public ReadOnly Property ActiveCell As UltraGridCell
            Get
                If CurrentCell Is Nothing Then Return Nothing
                Return CellAt(CurrentCell.RowIndex, CurrentCell.ColumnIndex)
            End Get
        End Property

        Friend ReadOnly Property EditCell As UltraGridCell
            Get
                Return mzEditCell
            End Get
        End Property

        ''' <summary>The DataGridView's selected cells, ordered by row and then by column.</summary>
        Friend Function SelectedGridCells() As List(Of UltraGridCell)
            Dim lzCells As New List(Of UltraGridCell)
            For Each lzGridCell As DataGridViewCell In SelectedCells
                lzCells.Add(CellAt(lzGridCell.RowIndex, lzGridCell.ColumnIndex))
            Next
            lzCells.Sort(Function(rzA, rzB) If(rzA.Row Is rzB.Row, rzA.Column.GridColumn.Index - rzB.Column.GridColumn.Index, rzA.Row.GridRow.Index - rzB.Row.GridRow.Index))
            Return lzCells
        End Function

        ''' <summary>Works on the overlay control while rzCell is edited; an EditorWithMask where the column has MaskInput.</summary>
        Friend Function EditorFor(ByVal rzCell As UltraGridCell) As EmbeddableEditorBase
            Dim lzControl As Control = If(rzCell Is mzEditCell, mzEditor, Nothing)
            If rzCell.Column.MaskInput <> "" Then Return New EditorWithMask(lzControl)
            Return New EmbeddableEditorBase(lzControl)
        End Function

        ''' <summary>While editing, Cut, Copy and Paste act on the editor's text.</summary>
        Public Sub PerformAction(ByVal rzAction As UltraGridAction)
            If mzEditor IsNot Nothing AndAlso rzAction >= UltraGridAction.Cut AndAlso rzAction <= UltraGridAction.Paste Then
                Dim lzEditor As EmbeddableEditorBase = EditorFor(mzEditCell)
                If rzAction = UltraGridAction.Paste Then
                    If Clipboard.ContainsText() Then lzEditor.SelectedText = Clipboard.GetText()
                ElseIf lzEditor.SelectionLength > 0 Then
                    Clipboard.SetText(lzEditor.SelectedText)
                    If rzAction = UltraGridAction.Cut Then lzEditor.SelectedText = ""
                End If
                Return
            End If
            Select Case rzAction
                Case UltraGridAction.EnterEditMode
                    EnterEditMode()
                Case UltraGridAction.ExitEditMode
                    CloseEditor(True, True)
                Case UltraGridAction.BelowCellActivateAllowingEdit
                    ActivateCellBelow()
                Case UltraGridAction.Copy
                    CopyCells()
                Case UltraGridAction.Cut
                    CopyCells()
                    Dim lzChanges As New List(Of CellChange)
                    For Each lzCell As UltraGridCell In SelectedGridCells()
                        If lzCell.CanEnterEditMode Then lzChanges.Add(New CellChange(lzCell, DBNull.Value))
                    Next
                    CommitUserChanges(lzChanges)
                Case UltraGridAction.Paste
                    PasteCells()
                Case UltraGridAction.Undo
                    ApplyStep(mzUndo, mzRedo, True)
                Case UltraGridAction.Redo
                    ApplyStep(mzRedo, mzUndo, False)
            End Select
        End Sub

        ''' <summary>Shows the overlay editor over the active cell: a drop-down for a ValueList column, else a TextBox.</summary>
        Private Sub EnterEditMode()
            Dim lzCell As UltraGridCell = ActiveCell
            If lzCell Is Nothing OrElse lzCell Is mzEditCell OrElse Not lzCell.CanEnterEditMode Then Return
            CloseEditor(True, True)
            Dim lzColumn As UltraGridColumn = lzCell.Column
            Dim lzBounds As Rectangle = GetCellDisplayRectangle(lzCell.GridCell.ColumnIndex, lzCell.GridCell.RowIndex, False)
            If lzBounds.Width = 0 OrElse lzBounds.Right > ClientSize.Width Then
                ScrollColumnIntoView(lzCell.GridCell.ColumnIndex)
                lzBounds = GetCellDisplayRectangle(lzCell.GridCell.ColumnIndex, lzCell.GridCell.RowIndex, False)
            End If
            If lzBounds.Width = 0 OrElse lzBounds.Height = 0 Then Return
            If lzColumn.ValueList IsNot Nothing Then
                ' Its own BindingContext: under Mono, a list control added without one makes the
                ' form create one, and the DataGridView then rebinds and resets its current cell.
                Dim lzCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDown, .Font = Font, .BindingContext = New BindingContext}
                For Each lzItem As ValueListItem In lzColumn.ValueList.SortedItems()
                    lzCombo.Items.Add(lzItem.DisplayText)
                Next
                lzCombo.MaxDropDownItems = Math.Max(1, lzColumn.ValueList.MaxDropDownItems)
                mzEditor = lzCombo
            Else
                Dim lzText As New TextBox With {.BorderStyle = System.Windows.Forms.BorderStyle.None, .Font = Font}
                If lzColumn.CellMultiLine = DefaultableBoolean.True Then
                    lzText.Multiline = True
                    If lzColumn.VertScrollBar Then lzText.ScrollBars = ScrollBars.Vertical
                    lzBounds.Height = Math.Max(lzBounds.Height, Math.Min(Font.Height * 5, ClientSize.Height - lzBounds.Top))
                End If
                mzEditor = lzText
            End If
            mzEditCell = lzCell
            mzEditor.Text = lzCell.Text
            mzEditor.Bounds = lzBounds
            Controls.Add(mzEditor)
            AddHandler mzEditor.Leave, AddressOf EditorLeave
            AddHandler mzEditor.KeyDown, AddressOf EditorKeyDown
            mzEditor.Focus()
            CObj(mzEditor).SelectAll()
        End Sub

        ''' <summary>
        ''' Scrolls so the column is the first one shown. Mono's DataGridView follows only a scroll
        ''' bar Scroll event (its own scrolling to the current cell can leave the cell out of view,
        ''' and a zero-width editor hangs Mono), so the event is raised as a drag would raise it.
        ''' </summary>
        Private Sub ScrollColumnIntoView(ByVal rintColumnIndex As Integer)
            If Not HorizontalScrollBar.Visible Then Return
            Dim lzColumn As DataGridViewColumn = Columns(rintColumnIndex)
            Dim liOld As Integer = HorizontalScrollBar.Value
            HorizontalScrollBar.Value = Math.Min(HorizontalScrollBar.Maximum, Columns.Cast(Of DataGridViewColumn).Where( _
                Function(rzOther) rzOther.Visible AndAlso rzOther.DisplayIndex < lzColumn.DisplayIndex).Sum(Function(rzOther) rzOther.Width))
            GetType(ScrollBar).GetMethod("OnScroll", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(HorizontalScrollBar, _
                {New ScrollEventArgs(ScrollEventType.ThumbPosition, liOld, HorizontalScrollBar.Value, ScrollOrientation.HorizontalScroll)})
        End Sub

        Private Sub EditorLeave(ByVal sender As Object, ByVal e As EventArgs)
            CloseEditor(True, False)
        End Sub

        ''' <summary>Under Mono, Enter and Escape reach the editor's KeyDown rather than ProcessCmdKey.</summary>
        Private Sub EditorKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            If (e.KeyData = Keys.Enter OrElse e.KeyData = Keys.Escape) AndAlso Not ListOpen Then
                e.SuppressKeyPress = True
                ProcessCmdKey(Nothing, e.KeyData)
            End If
        End Sub

        ''' <summary>While the editor's list is open, keys other than Enter belong to the list.</summary>
        Private ReadOnly Property ListOpen As Boolean
            Get
                Return TypeOf mzEditor Is ComboBox AndAlso DirectCast(mzEditor, ComboBox).DroppedDown
            End Get
        End Property

        ''' <summary>
        ''' Removes the overlay editor and, with rblnCommit, commits its text if changed.
        ''' rblnRefocus gives the focus back to the grid if the editor had it.
        ''' </summary>
        Private Sub CloseEditor(ByVal rblnCommit As Boolean, ByVal rblnRefocus As Boolean)
            If mzEditor Is Nothing Then Return
            Dim lzEditor As Control = mzEditor
            Dim lzCell As UltraGridCell = mzEditCell
            Dim lblnFocused As Boolean = lzEditor.ContainsFocus
            Dim lstrText As String = lzEditor.Text
            RemoveHandler lzEditor.Leave, AddressOf EditorLeave
            mzEditor = Nothing
            mzEditCell = Nothing
            Controls.Remove(lzEditor)
            lzEditor.Dispose()
            If rblnRefocus AndAlso lblnFocused Then Focus()
            If rblnCommit AndAlso lstrText <> lzCell.Text Then
                CommitUserChanges(New List(Of CellChange) From {New CellChange(lzCell, lstrText)})
            End If
        End Sub

        Private Sub ActivateCellBelow()
            Dim lzCell As UltraGridCell = ActiveCell
            If lzCell Is Nothing Then Return
            For liRow As Integer = lzCell.Row.GridRow.Index + 1 To MyBase.Rows.Count - 1
                If MyBase.Rows(liRow).Visible Then
                    Dim lzBelow As UltraGridCell = CellAt(liRow, lzCell.GridCell.ColumnIndex)
                    lzBelow.Activate()
                    ClearSelection()
                    lzBelow.GridCell.Selected = True
                    Return
                End If
            Next
        End Sub

        ''' <summary>Selected cell texts: a tab between cells of a row, a line break between rows.</summary>
        Private Sub CopyCells()
            Dim lzText As New System.Text.StringBuilder
            Dim lzLastRow As UltraGridRow = Nothing
            For Each lzCell As UltraGridCell In SelectedGridCells()
                If lzLastRow IsNot Nothing Then lzText.Append(If(lzCell.Row Is lzLastRow, vbTab, vbCrLf))
                lzText.Append(lzCell.Text)
                lzLastRow = lzCell.Row
            Next
            If lzLastRow IsNot Nothing Then Clipboard.SetDataObject(New DataObject(DataFormats.UnicodeText, lzText.ToString()), True)
        End Sub

        ''' <summary>
        ''' Pastes clipboard lines and tabs into the visible cells from the top-left selected cell; a
        ''' single value fills every selected cell. Read-only cells are skipped.
        ''' </summary>
        Private Sub PasteCells()
            If Not Clipboard.ContainsText() Then Return
            Dim lzLines As String() = Clipboard.GetText().Replace(vbCrLf, vbLf).TrimEnd(CChar(vbLf)).Split(CChar(vbLf))
            Dim lzSelected As List(Of UltraGridCell) = SelectedGridCells()
            If lzSelected.Count = 0 AndAlso ActiveCell IsNot Nothing Then lzSelected.Add(ActiveCell)
            If lzSelected.Count = 0 Then Return
            Dim lzTargets As New List(Of CellChange)
            If lzLines.Length = 1 AndAlso Not lzLines(0).Contains(vbTab) Then
                For Each lzCell As UltraGridCell In lzSelected
                    lzTargets.Add(New CellChange(lzCell, lzLines(0)))
                Next
            Else
                Dim lzRows As New List(Of UltraGridRow)
                For Each lzRow As UltraGridRow In Rows
                    If lzRow.GridRow.Visible Then lzRows.Add(lzRow)
                Next
                Dim liTop As Integer = lzRows.IndexOf(lzSelected(0).Row)
                If liTop < 0 Then Return
                Dim liLeft As Integer = Integer.MaxValue
                For Each lzCell As UltraGridCell In lzSelected
                    liLeft = Math.Min(liLeft, lzCell.GridCell.ColumnIndex)
                Next
                For liLine As Integer = 0 To Math.Min(lzLines.Length, lzRows.Count - liTop) - 1
                    Dim lzValues As String() = lzLines(liLine).Split(CChar(vbTab))
                    For liValue As Integer = 0 To Math.Min(lzValues.Length, Columns.Count - liLeft) - 1
                        lzTargets.Add(New CellChange(lzRows(liTop + liLine).Cells(liLeft + liValue), lzValues(liValue)))
                    Next
                Next
            End If
            lzTargets.RemoveAll(Function(rzChange) Not rzChange.Cell.CanEnterEditMode)
            CommitUserChanges(lzTargets)
        End Sub

#End Region

#Region " Sorting and filtering "

        ''' <summary>Sorts by the column, blanks first; sorting by the same column again reverses the order.</summary>
        Private Sub SortBy(ByVal rzColumn As UltraGridColumn)
            CloseEditor(True, True)
            mblnSortDescending = rzColumn Is mzSortColumn AndAlso Not mblnSortDescending
            mzSortColumn = rzColumn
            Dim liSign As Integer = If(mblnSortDescending, -1, 1)
            Sort(Comparer(Of Object).Create(
                Function(rzX, rzY)
                    Dim lzX As Object = DirectCast(DirectCast(rzX, DataGridViewRow).Tag, UltraGridRow).Cells(rzColumn.Key).Value
                    Dim lzY As Object = DirectCast(DirectCast(rzY, DataGridViewRow).Tag, UltraGridRow).Cells(rzColumn.Key).Value
                    If TypeOf lzX Is DBNull OrElse TypeOf lzY Is DBNull Then Return liSign * (TypeOf lzY Is DBNull).CompareTo(TypeOf lzX Is DBNull)
                    Return liSign * Comparer.Default.Compare(lzX, lzY)
                End Function))
            For Each lzGridColumn As DataGridViewColumn In Columns
                lzGridColumn.HeaderCell.SortGlyphDirection = SortOrder.None
            Next
            rzColumn.GridColumn.HeaderCell.SortGlyphDirection = If(mblnSortDescending, SortOrder.Descending, SortOrder.Ascending)
        End Sub

        ''' <summary>
        ''' Opens the filter menu under the column header: "(All)" and the column's distinct cell texts
        ''' ("(Blanks)" for empty). Choosing one sets the filter and raises AfterRowFilterChanged.
        ''' </summary>
        Public Function ShowFilterDropDown(ByVal rzColumn As UltraGridColumn) As ContextMenuStrip
            CloseEditor(True, True)
            Dim lzFilter As ColumnFilter = DisplayLayout.Bands(0).ColumnFilters(rzColumn.Key)
            Dim lstrCurrent As String = If(lzFilter.FilterConditions.Count = 0, Nothing, lzFilter.FilterConditions(0).CompareText)
            Dim lzChoices As New SortedSet(Of String)(StringComparer.CurrentCulture)
            For Each lzRow As UltraGridRow In Rows
                lzChoices.Add(lzRow.Cells(rzColumn.Key).Text)
            Next
            If mzFilterMenu IsNot Nothing Then mzFilterMenu.Dispose()
            mzFilterMenu = New ContextMenuStrip
            For Each lstrChoice As String In (New String() {Nothing}).Concat(lzChoices)
                Dim lstrText As String = lstrChoice
                Dim lzItem As New ToolStripMenuItem(If(lstrText Is Nothing, "(All)", If(lstrText = "", "(Blanks)", lstrText)))
                lzItem.Checked = String.Equals(lstrText, lstrCurrent)
                AddHandler lzItem.Click, Sub(rzSender As Object, rzArgs As EventArgs) SetFilter(lzFilter, lstrText)
                mzFilterMenu.Items.Add(lzItem)
            Next
            Dim lzHeader As Rectangle = GetCellDisplayRectangle(rzColumn.GridColumn.Index, -1, False)
            mzFilterMenu.Show(Me, New Point(lzHeader.Left, lzHeader.Bottom))
            Return mzFilterMenu
        End Function

        Private Sub SetFilter(ByVal rzFilter As ColumnFilter, ByVal rstrText As String)
            mzFilterMenu.Close()
            rzFilter.SetCondition(rstrText)
            RaiseEvent AfterRowFilterChanged(Me, New AfterRowFilterChangedEventArgs(rzFilter.Column, rzFilter))
        End Sub

        ''' <summary>Shows only the rows that pass every column filter.</summary>
        Friend Sub ApplyFilters()
            CloseEditor(True, True)
            For Each lzRow As UltraGridRow In Rows
                Dim lblnShow As Boolean = True
                For Each lzFilter As ColumnFilter In DisplayLayout.Bands(0).ColumnFilters
                    lblnShow = lblnShow AndAlso lzFilter.Matches(lzRow)
                Next
                If Not lblnShow AndAlso CurrentCell IsNot Nothing AndAlso CurrentCell.RowIndex = lzRow.GridRow.Index Then CurrentCell = Nothing
                lzRow.GridRow.Visible = lblnShow
            Next
        End Sub

#End Region

#Region " Keyboard and mouse "

        ''' <summary>
        ''' Enter goes to KeyDown, also from the editor, and first closes the editor's list, which
        ''' under Mono does nothing on Enter; Escape cancels an edit.
        ''' </summary>
        Protected Overrides Function ProcessCmdKey(ByRef rzMsg As Message, ByVal rzKeyData As Keys) As Boolean
            If rzKeyData = Keys.Enter AndAlso ListOpen Then DirectCast(mzEditor, ComboBox).DroppedDown = False
            If ListOpen Then
                Return MyBase.ProcessCmdKey(rzMsg, rzKeyData)
            ElseIf rzKeyData = Keys.Enter Then
                OnKeyDown(New KeyEventArgs(rzKeyData))
                Return True
            ElseIf rzKeyData = Keys.Escape AndAlso mzEditor IsNot Nothing Then
                CloseEditor(False, True)
                Return True
            End If
            Return MyBase.ProcessCmdKey(rzMsg, rzKeyData)
        End Function

        ''' <summary>Mono's DataGridView would also move down on Enter after KeyDown; the KeyDown handlers decide instead.</summary>
        Protected Overrides Function ProcessDataGridViewKey(ByVal e As KeyEventArgs) As Boolean
            If e.KeyCode = Keys.Enter Then Return True
            Return MyBase.ProcessDataGridViewKey(e)
        End Function

        ''' <summary>When a KeyPress handler started editing but left the key unhandled, the character goes into the editor.</summary>
        Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
            Dim lblnWasEditing As Boolean = mzEditor IsNot Nothing
            MyBase.OnKeyPress(e)
            If Not lblnWasEditing AndAlso mzEditor IsNot Nothing AndAlso Not e.Handled AndAlso Not Char.IsControl(e.KeyChar) Then
                EditorFor(mzEditCell).SelectedText = e.KeyChar
                e.Handled = True
            End If
        End Sub

        ''' <summary>A click commits an edit; the grid keeps the focus, which Mono loses when the editor goes.</summary>
        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            CloseEditor(True, False)
            If Not Focused Then Focus()
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnScroll(ByVal e As ScrollEventArgs)
            CloseEditor(True, True)
            MyBase.OnScroll(e)
        End Sub

        Protected Overrides Sub OnCellMouseClick(ByVal e As DataGridViewCellMouseEventArgs)
            MyBase.OnCellMouseClick(e)
            ' Only EditAndSelectText starts editing on a click; the real grid also enters edit
            ' mode for CellClickAction.Edit.
            If e.Button = MouseButtons.Left AndAlso ModifierKeys = Keys.None AndAlso e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 _
                    AndAlso DisplayLayout.Override.CellClickAction = CellClickAction.EditAndSelectText Then
                CellAt(e.RowIndex, e.ColumnIndex).Activate()
                EnterEditMode()
            End If
        End Sub

        Protected Overrides Sub OnCellMouseDoubleClick(ByVal e As DataGridViewCellMouseEventArgs)
            MyBase.OnCellMouseDoubleClick(e)
            If e.Button = MouseButtons.Left AndAlso e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
                RaiseEvent DoubleClickCell(Me, New DoubleClickCellEventArgs(CellAt(e.RowIndex, e.ColumnIndex)))
            End If
        End Sub

        ''' <summary>A right-click opens the filter menu when filtering is allowed; a left-click sorts under SortMulti.</summary>
        Protected Overrides Sub OnColumnHeaderMouseClick(ByVal e As DataGridViewCellMouseEventArgs)
            MyBase.OnColumnHeaderMouseClick(e)
            If e.ColumnIndex < 0 Then Return
            Dim lzColumn As UltraGridColumn = DisplayLayout.Bands(0).Columns(e.ColumnIndex)
            ' A right-click on the header is the only way the filter menu opens here; the real
            ' grid shows filter icons in the column headers for this.
            If e.Button = MouseButtons.Right AndAlso DisplayLayout.Override.AllowRowFiltering = DefaultableBoolean.True Then
                ShowFilterDropDown(lzColumn)
            ElseIf e.Button = MouseButtons.Left AndAlso DisplayLayout.Override.HeaderClickAction = HeaderClickAction.SortMulti Then
                SortBy(lzColumn)
            End If
        End Sub

#End Region

    End Class

    ''' <summary>One cell's change, kept for undo and redo.</summary>
    Friend Class CellChange

        Public ReadOnly Cell As UltraGridCell
        Public OldValue As Object
        Public NewValue As Object

        Public Sub New(ByVal rzCell As UltraGridCell, ByVal rzNewValue As Object)
            Cell = rzCell
            NewValue = rzNewValue
        End Sub

    End Class

End Namespace
