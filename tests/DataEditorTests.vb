Imports Cimera_Plugins_Dataloader
Imports Infragistics.Win.UltraWinGrid
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Controls

''' <summary>
''' The Data Editor's jobs on the sample customers, as DataEditorPlugIn.Execute opens it: the
''' grid, editing, the Edit and Data menus, and Update.
''' </summary>
Public Class DataEditorTests

    ''' <summary>
    ''' These are replaced by each OpenEditor call, so after a second call the helpers act on the
    ''' newest form and grid.
    ''' </summary>
    Private mzForm As Form_DataEditor
    Private mzGrid As UltraGrid

    ''' <summary>
    ''' xUnit builds a new instance for every Fact. So each test starts from a fresh sample session
    ''' and an editor opened on the first two sample items.
    ''' </summary>
    Public Sub New()
        OpenSampleSession()
        OpenEditor("CI:000001", "CI:000002")
    End Sub

    ''' <summary>
    ''' Opens the editor on the items through DataEditorPlugIn.Execute.
    ''' </summary>
    Private Sub OpenEditor(ByVal ParamArray rstrObjectIDs() As String)
        Dim lzSelection As New CimeraObjects
        For Each lstrObjectID As String In rstrObjectIDs
            lzSelection.Add(GetItem(lstrObjectID))
        Next
        ' The editor must report 0 before the test goes on to look up the form it opened.
        Assert.Equal(0, New DataEditorPlugIn().Execute(lzSelection))
        mzForm = OpenForm(Of Form_DataEditor)()
        ' The grid is reached by its control name. Every helper below assumes this field points at
        ' the grid of the form opened last.
        mzGrid = FindControl(Of UltraGrid)(mzForm, "UltraGrid1")
    End Sub

    Private Function Row(ByVal rintIndex As Integer) As UltraGridRow
        ' Rows can only be enumerated in the stub, so the whole display order is copied to a list.
        ' An index past the last row throws. The same UltraGridRow objects come back on every
        ' call, because each one is held in its DataGridViewRow's Tag; Assert.Same in the typing
        ' test depends on that.
        Dim lzRows As New List(Of UltraGridRow)
        For Each lzRow As UltraGridRow In mzGrid.Rows
            lzRows.Add(lzRow)
        Next
        Return lzRows(rintIndex)
    End Function

    ''' <summary>
    ''' What the cell's drop-down editor offers, or Nothing when it has none.
    ''' </summary>
    Private Function DropDown(ByVal rzCell As UltraGridCell) As String
        rzCell.Activate()
        mzGrid.PerformAction(UltraGridAction.EnterEditMode)
        ' The stub grid is a DataGridView, so the editing control sits in its Controls while the
        ' cell is in edit mode. A text cell has no ComboBox there, which gives Nothing.
        ' SingleOrDefault throws if two are present.
        Dim lzEditor As ComboBox = CType(mzGrid, DataGridView).Controls.OfType(Of ComboBox).SingleOrDefault
        ' Edit mode is left before returning, so the next cell is activated from a clean state.
        mzGrid.PerformAction(UltraGridAction.ExitEditMode)
        ' The items are joined with "|". A blank first entry therefore shows as a leading bar, as
        ' in "|Low|Medium|High".
        Return If(lzEditor Is Nothing, Nothing, String.Join("|", lzEditor.Items.Cast(Of Object)))
    End Function

    Private Function Column(ByVal rstrFieldID As String) As UltraGridColumn
        Return mzGrid.DisplayLayout.Bands(0).Columns(rstrFieldID)
    End Function

    ''' <summary>
    ''' Types the text into the cell as a user does: a double-click, the text, then Enter.
    ''' </summary>
    Private Sub TypeInto(ByVal rzCell As UltraGridCell, ByVal rstrText As String)
        rzCell.Activate()
        mzGrid.PerformAction(UltraGridAction.EnterEditMode)
        ' Selecting from 0 to TextLength and then setting SelectedText replaces the whole old
        ' content, whatever it was.
        rzCell.EditorResolved.SelectionStart = 0
        rzCell.EditorResolved.SelectionLength = rzCell.EditorResolved.TextLength
        rzCell.EditorResolved.SelectedText = rstrText
        ' Leaving edit mode is what commits the typed text. Any refusal dialog appears here.
        mzGrid.PerformAction(UltraGridAction.ExitEditMode)
    End Sub

    ''' <summary>
    ''' Types the text into the selected cell by keyboard, then Enter, as the message loop hands
    ''' the keys to the grid and to the overlay editor, whose list the user may have opened.
    ''' </summary>
    Private Sub KeyIn(ByVal rzCell As UltraGridCell, ByVal rstrText As String, Optional ByVal rblnOpenList As Boolean = False)
        rzCell.Activate()
        ' The selection is reset to just this cell, so only it receives the keystrokes.
        mzGrid.Selected.Cells.Clear()
        mzGrid.Selected.Cells.Add(rzCell)
        ' OnKeyPress is protected on Control, so it is called through reflection. Only the first
        ' character goes through the grid. The next line expects that key to have opened the
        ' cell's editor. rstrText must therefore hold at least one character.
        GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(mzGrid, {New KeyPressEventArgs(rstrText(0))})
        rzCell.EditorResolved.SelectedText = rstrText.Substring(1)
        ' Single throws unless exactly one ComboBox editor is open, so KeyIn suits drop-down cells
        ' only.
        Dim lzEditor As ComboBox = CType(mzGrid, DataGridView).Controls.OfType(Of ComboBox).Single
        lzEditor.DroppedDown = rblnOpenList
        ' The message value is WM_KEYDOWN carrying Enter. It goes to the editor's
        ' PreProcessMessage, as the message loop would send it, with the list open or closed as
        ' asked.
        lzEditor.PreProcessMessage(Message.Create(lzEditor.Handle, &H100, New IntPtr(Keys.Enter), IntPtr.Zero))
    End Sub

    Private Function ClickMenu(ByVal rstrMenu As String, ByVal rstrItem As String) As Boolean
        ' Find with False searches only the top-level items. Index 0 throws when the name does not
        ' exist.
        Dim lzMenu As ToolStripMenuItem = CType(mzForm.MainMenuStrip.Items.Find(rstrMenu, False)(0), ToolStripMenuItem)
        ' The drop-down is opened first, so whatever sets the items' enabled state on opening has
        ' run before Enabled is read.
        lzMenu.ShowDropDown()
        Dim lzItem As ToolStripItem = lzMenu.DropDownItems.Find(rstrItem, False)(0)
        ' Enabled is read before the click, which may change the state. ToolStripItem.PerformClick
        ' does nothing on a disabled item.
        Dim lblnEnabled As Boolean = lzItem.Enabled
        lzItem.PerformClick()
        lzMenu.HideDropDown()
        Return lblnEnabled
    End Function

    <Fact>
    Public Sub GridShowsEachFieldAsAUserReadsIt()
        Assert.Equal(21, mzGrid.DisplayLayout.Bands(0).Columns.Count)
        Assert.Equal("Item name", Column("FLD:A$CINAME").Header.Caption)
        Assert.Equal("Number of employees", Column("FLD:U$EMPLOYEES").Header.Caption)
        Assert.Equal("Bucket", Column("FLD:O$CIBUCKET").Header.Caption)
        ' These four fields are shown but locked: disabled and drawn brown. The item name, checked
        ' next, stays editable.
        For Each lstrID As String In {"FLD:A$CIOBJID", "FLD:O$CITYPE", "FLD:A$CICREATED", "FLD:A$CIUPDATED"}
            Assert.Equal(Activation.Disabled, Column(lstrID).CellActivation)
            Assert.Equal(Color.Brown, Column(lstrID).CellAppearance.ForeColor)
        Next
        Assert.Equal(Activation.AllowEdit, Column("FLD:A$CINAME").CellActivation)

        Dim lzRow As UltraGridRow = Row(0)
        ' Assert.Equal compares the two sequences element by element. They contain display texts,
        ' so a Boolean shows as "True" and numbers show without formatting.
        Assert.Equal({"CI:000001", "Acme Ltd", "Main", "Active", "Sales", "Eve Editor", "Sales/Ada Admin", "High", "True", "250", "4.5"}, _
            {"FLD:A$CIOBJID", "FLD:A$CINAME", "FLD:O$CIBUCKET", "FLD:O$CISTATUS", "FLD:U$OWNER", "FLD:U$MANAGER", "FLD:U$ASSIGNED", "FLD:U$PRIORITY", _
             "FLD:U$ACTIVE", "FLD:U$EMPLOYEES", "FLD:U$RATING"}.Select(Function(rstrID) lzRow.Cells(rstrID).Text))
        Assert.Equal(New Date(2026, 3, 31), lzRow.Cells("FLD:U$DUE").Value)
        Assert.Equal(New Date(2026, 1, 5, 9, 0, 0), lzRow.Cells("FLD:A$CICREATED").Value)
        ' The boxed value must be a Long for this to pass, which fixes the employees column type
        ' as Int64.
        Assert.Equal(250L, lzRow.Cells("FLD:U$EMPLOYEES").Value)
        Assert.Equal("Archive", Row(1).Cells("FLD:O$CIBUCKET").Text)
        Assert.Equal("Asked for a quote", Row(1).Cells("FLD:U$NOTES").Text)

        ' The item name is a free-text field, so it gets Nothing (no drop-down). The optional
        ' fields offer a blank entry first.
        Assert.Equal({"Main|Archive", "Active|Draft|Retired", "Sales|Support", "|Low|Medium|High", "|True|False", Nothing}, _
            {"FLD:O$CIBUCKET", "FLD:O$CISTATUS", "FLD:U$OWNER", "FLD:U$PRIORITY", "FLD:U$ACTIVE", "FLD:A$CINAME"}.Select(Function(rstrID) DropDown(lzRow.Cells(rstrID))))
        ' Before any edit, Tag is empty.
        Assert.Null(lzRow.Cells("FLD:O$CIBUCKET").Tag)
    End Sub

    <Fact>
    Public Sub EditsAreConvertedMarkedAndRefused()
        Dim lzCell As UltraGridCell = Row(0).Cells("FLD:O$CIBUCKET")
        ' The lower-case entry is accepted and shown as typed. Tag then keeps the stored original
        ' value, and the salmon colour marks the cell as changed.
        TypeInto(lzCell, "archive")
        Assert.Equal("archive", lzCell.Text)
        Assert.Equal("BKT:MAIN", lzCell.Tag)
        Assert.Equal(Color.LightSalmon, lzCell.Appearance.BackColor)

        ' The watcher is set before the edit whose dialog it should catch.
        Dim lzMessage As List(Of String) = DismissNextDialog()
        ' A value outside the list is refused. The dialog's first entry is "Data Editor", and the
        ' cell keeps "archive".
        TypeInto(lzCell, "Nowhere")
        Assert.Equal("Data Editor", lzMessage(0))
        Assert.Equal("archive", lzCell.Text)

        ' Typing the original value back clears both the mark and the Tag. So marking follows a
        ' comparison with the original, not the mere fact that an edit happened.
        TypeInto(lzCell, "Main")
        Assert.Null(lzCell.Tag)
        Assert.True(lzCell.Appearance.BackColor.IsEmpty)
    End Sub

    <Fact>
    Public Sub TypingIntoADropDownCellAndEnterCommitsOrRefuses()
        KeyIn(Row(0).Cells("FLD:U$PRIORITY"), "Low")
        Assert.Equal("Low", Row(0).Cells("FLD:U$PRIORITY").Text)
        Assert.Equal(Color.LightSalmon, Row(0).Cells("FLD:U$PRIORITY").Appearance.BackColor)
        ' Enter commits the typed value and moves the active cell one row down in the same column.
        Assert.Same(Row(1).Cells("FLD:U$PRIORITY"), mzGrid.ActiveCell)

        Dim lzMessage As List(Of String) = DismissNextDialog()
        ' With the list open, "Urgent" matches no entry and is refused. Row 1 keeps its original
        ' "Low" and stays unmarked.
        KeyIn(Row(1).Cells("FLD:U$PRIORITY"), "Urgent", True)
        Assert.Equal("Data Editor", lzMessage(0))
        Assert.Equal("Low", Row(1).Cells("FLD:U$PRIORITY").Text)
        Assert.Null(Row(1).Cells("FLD:U$PRIORITY").Tag)
    End Sub

    <Fact>
    Public Sub GroupOnlyValueShowsAsItsGroupAndCanBeChangedAndSaved()
        Dim lzCell As UltraGridCell = Row(1).Cells("FLD:U$ESCALATION")
        ' The stored value names only a group with an empty user part, shown by the trailing slash
        ' in the Tag below. The cell shows just the group name.
        Assert.Equal("Sales", lzCell.Text)
        TypeInto(lzCell, "Support")
        Assert.Equal("GRP:SALES/", lzCell.Tag)
        Assert.Equal(Color.LightSalmon, lzCell.Appearance.BackColor)
        TypeInto(lzCell, "Support/Liam Loader")
        ' Going back to the group alone counts as unchanged, even after two edits in between.
        TypeInto(lzCell, "Sales")
        Assert.Null(lzCell.Tag)
        Assert.True(lzCell.Appearance.BackColor.IsEmpty)

        TypeInto(lzCell, "Support/Liam Loader")
        FindControl(Of Button)(mzForm, "cmdUpdate").PerformClick()
        ' The saved value joins the group and user ids in the same "group/user" form.
        Assert.Equal("GRP:SUPPORT/USR:LOADER", GetItem("CI:000002").Fields("FLD:U$ESCALATION").Value)
    End Sub

    <Fact>
    Public Sub ResetChangePutsTheOriginalBack()
        Dim lzCell As UltraGridCell = Row(1).Cells("FLD:U$PRIORITY")
        ' Reset is disabled while nothing has changed.
        Assert.False(ClickMenu("EditToolStripMenuItem", "ResetToolStripMenuItem"))
        TypeInto(lzCell, "High")
        Dim lzName As UltraGridCell = Row(1).Cells("FLD:A$CINAME")
        TypeInto(lzName, "Globex Corp")
        ' Only the priority cell is selected, so Reset must restore it alone and leave the edited
        ' name.
        mzGrid.Selected.Cells.Clear()
        mzGrid.Selected.Cells.Add(lzCell)
        Assert.True(ClickMenu("EditToolStripMenuItem", "ResetToolStripMenuItem"))
        Assert.Equal("Low", lzCell.Text)
        Assert.Null(lzCell.Tag)
        Assert.Equal("Globex Corp", lzName.Text)

        ' Reset-all restores every changed cell, whatever the selection. Its enabled state is not
        ' checked here.
        ClickMenu("EditToolStripMenuItem", "ResetAllCellsclearChangeToolStripMenuItem")
        Assert.Equal("Globex", lzName.Text)
        Assert.Null(lzName.Tag)
    End Sub

    <Fact>
    Public Sub EditMenu_OffersOnlyWhatAppliesAndPastesAndUndoes()
        ' The object id column is locked. Copy still works on it, while Cut and Paste stay
        ' disabled even with text on the clipboard.
        mzGrid.Selected.Cells.Add(Row(0).Cells("FLD:A$CIOBJID"))
        Clipboard.SetText("Initech")
        Assert.True(ClickMenu("EditToolStripMenuItem", "CopyToolStripMenuItem1"))
        Assert.Equal("CI:000001", Clipboard.GetText())
        Assert.False(ClickMenu("EditToolStripMenuItem", "CutToolStripMenuItem1"))
        Assert.False(ClickMenu("EditToolStripMenuItem", "PasteToolStripMenuItem1"))

        Dim lzName As UltraGridCell = Row(1).Cells("FLD:A$CINAME")
        mzGrid.Selected.Cells.Clear()
        mzGrid.Selected.Cells.Add(lzName)
        ' On an editable cell, Paste is offered only while the clipboard holds text.
        Clipboard.Clear()
        Assert.False(ClickMenu("EditToolStripMenuItem", "PasteToolStripMenuItem1"))
        Clipboard.SetText("Initech")
        Assert.True(ClickMenu("EditToolStripMenuItem", "PasteToolStripMenuItem1"))
        Assert.Equal("Initech", lzName.Text)
        ' A paste is marked like an edit, with the original name kept in Tag. Undo then puts it
        ' back and clears the mark.
        Assert.Equal("Globex", lzName.Tag)
        ClickMenu("EditToolStripMenuItem", "UndoToolStripMenuItem")
        Assert.Equal("Globex", lzName.Text)
        Assert.Null(lzName.Tag)
    End Sub

    <Fact>
    Public Sub FilteredHeaderTurnsGreenUntilFiltersAreRemoved()
        Dim lzColumn As UltraGridColumn = Column("FLD:U$PRIORITY")
        ' Choosing "High" keeps row 0 (High) and hides row 1, whose priority is Low. The filtered
        ' column's header turns dark green.
        mzGrid.ShowFilterDropDown(lzColumn).Items.Cast(Of ToolStripItem).Single(Function(rzItem) rzItem.Text = "High").PerformClick()
        Assert.Equal(Color.DarkGreen, lzColumn.Header.Appearance.BackColor)
        Assert.Equal({True, False}, CType(mzGrid, DataGridView).Rows.Cast(Of DataGridViewRow).Select(Function(rzRow) rzRow.Visible))

        ' Removing all filters empties every column's conditions, shows all rows and clears the
        ' header colour.
        ClickMenu("DataToolStripMenuItem", "RemoveAllColumnFiltersToolStripMenuItem")
        Assert.True(lzColumn.Header.Appearance.BackColor.IsEmpty)
        For Each lzFilter As ColumnFilter In mzGrid.DisplayLayout.Bands(0).ColumnFilters
            Assert.Equal(0, lzFilter.FilterConditions.Count)
        Next
        Assert.All(CType(mzGrid, DataGridView).Rows.Cast(Of DataGridViewRow), Sub(rzRow) Assert.True(rzRow.Visible))
    End Sub

    <Fact>
    Public Sub UpdateSavesChangedRowsAndColoursThem()
        Dim lzAcme As UltraGridRow = Row(0)
        Dim lzGlobex As UltraGridRow = Row(1)
        ' Two fields of the second item are changed. The first item is left untouched.
        TypeInto(lzGlobex.Cells("FLD:U$RATING"), "3.25")
        TypeInto(lzGlobex.Cells("FLD:O$CISTATUS"), "Retired")
        FindControl(Of Button)(mzForm, "cmdUpdate").PerformClick()

        Dim lzCI As CIObject = GetItem("CI:000002")
        Assert.Equal("3.25", lzCI.Fields("FLD:U$RATING").Value)
        Assert.Equal("STA:RETIRED", lzCI.Fields("FLD:O$CISTATUS").Value)
        ' The untouched notes field is still saved as it was. Changed fields are saved in their
        ' stored forms: the rating as text and the status as its id.
        Assert.Equal("Asked for a quote", lzCI.Fields("FLD:U$NOTES").Value)
        ' After Update, the unchanged row turns light gray. The saved row turns light green and is
        ' locked, and the form is closed or hidden.
        Assert.Equal(Color.LightGray, lzAcme.CellAppearance.BackColor)
        Assert.Equal(Color.LightGreen, lzGlobex.CellAppearance.BackColor)
        Assert.Equal(Activation.Disabled, lzGlobex.Activation)
        Assert.True(mzForm.IsDisposed OrElse Not mzForm.Visible)
    End Sub

    <Fact>
    Public Sub UpdateSavesAnItemVersion()
        ' A second editor is opened within this test, on two other items, where the version name
        ' field appears as a column.
        OpenEditor("CI:000006", "CI:000007")
        Assert.Equal("Version name", Column("FLD:A$CIVERSIONNAME").Header.Caption)

        Dim lzRow As UltraGridRow = Row(1)
        TypeInto(lzRow.Cells("FLD:A$CIVERSIONNAME"), "2.1")
        FindControl(Of Button)(mzForm, "cmdUpdate").PerformClick()
        Assert.Equal("2.1", GetItem("CI:000007").Fields("FLD:A$CIVERSIONNAME").Value)
        Assert.Equal(Color.LightGreen, lzRow.CellAppearance.BackColor)
        Assert.True(mzForm.IsDisposed OrElse Not mzForm.Visible)
    End Sub

End Class
