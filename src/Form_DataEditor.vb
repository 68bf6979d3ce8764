' Shows a set of items in an editable grid, tracks each edit and writes the changed items back
' through the session. Initialise builds a DataTable from the item type's field definitions and
' the given objects, binds it, then sets up captions, masks, drop-down lists and read-only
' columns. Each grid column's Tag holds its FieldDef, and each edited cell's Tag holds the
' original value in stored form, so a cell Tag that is not Nothing is the only marker of an
' unsaved change. The Update button walks the rows and saves each changed one with UpdateItem, and
' the closing handler asks for confirmation before discarding marked changes.
Option Strict On
Option Explicit On

Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Common.FieldDef
Imports ZalvaRen.Cimera.Controls
Imports ZalvaRen.Cimera.Controls.CimeraGlobal

Public Class Form_DataEditor
    Inherits ZalvaRen.Cimera.Controls.CimeraForm

    ''' <summary>
    ''' Object kind of the element at index 1 passed to Initialise; CIVEnum selects the CIVFields
    ''' and CIVDisplayItems lists instead of CIFields and CIDisplayItems.
    ''' </summary>
    Private mzObjType As CIObject.CIObjectType
    ''' <summary>
    ''' Type definition looked up from the CIType of the element at index 1; every row is read with
    ''' this type's fields, and GetValueList and GetFieldValue use it for lifecycle, bucket and
    ''' field conversion.
    ''' </summary>
    Private mzItemType As ItemType

    ''' <summary>
    ''' Filled once in Initialise and reused both for the GROUPUSER and GROUPOPTUSER drop-downs and
    ''' for every GetFieldValue conversion.
    ''' </summary>
    Private mzGroupsAndUsersList As ZalvaRen.Cimera.Common.Strings

    ''' <summary>
    ''' Set by the Stop button and polled by cmdUpdate_Click after each row; reset to False at the
    ''' start of each update run.
    ''' </summary>
    Private mblnCancelUpdate As Boolean

    ''' <summary>
    ''' Returns 0 once the grid is bound, or 8 after showing the error if the groups-and-users list
    ''' could not be fetched. The field set used for every row is chosen from the object at index 1,
    ''' so all objects are read as that one item type.
    ''' </summary>
    Public Function Initialise(ByVal rzCimeraObjects As CimeraObjects) As Integer

        Dim lzFieldList As FieldDefCollection
        Dim lzDisplayList As FormDisplayItemCollection
        Dim liRC As Integer
        Dim lzErrorInfo As ErrorInfo

        Dim lzColList As System.Data.DataTable
        Dim lzFieldDef As FieldDef
        Dim lzType As Type
        Dim lzValues(-1) As Object
        Dim lzCICurrent As CIObject
        Dim liPropCntr As Integer
        Dim lzDataCol As System.Data.DataColumn
        Dim lzFLD As ZalvaRen.Cimera.Common.FieldDef
        Dim lblnExists As Boolean
        Dim liCNTR As Integer

        Dim lzGridCol As Infragistics.Win.UltraWinGrid.UltraGridColumn
        Dim lzValueList As Infragistics.Win.ValueList
        Dim lsItem As String

        LoadLocationAndSize()

        ' Stop is only shown while an update run is in progress.
        Me.cmdStop.Visible = False

        mzObjType = CType(rzCimeraObjects(1), CIObject).ObjType

        mzItemType = gzSession.Cache.CITypes(CType(rzCimeraObjects(1), CIObject).CIType)

        lzErrorInfo = New ZalvaRen.Cimera.Common.ErrorInfo
        liRC = ItemController.GetGroupsAndUsersList(mzGroupsAndUsersList, lzErrorInfo)

        ' Results up to LockObtained are accepted; only a code above it aborts initialisation.
        If liRC > KeyedCollectionBase.ErrorValues.LockObtained Then
            Form_ErrorDisplay.Display(lzErrorInfo)
            Return 8
        End If

        lzFieldList = Nothing
        lzDisplayList = Nothing

        If mzObjType = CIObject.CIObjectType.CIVEnum Then

            lzFieldList = mzItemType.CIVFields
            lzDisplayList = mzItemType.CIVDisplayItems

        Else

            lzFieldList = mzItemType.CIFields
            lzDisplayList = mzItemType.CIDisplayItems

        End If

        ' One column per field, named by field ID, so later lookups by column name find both the
        ' FieldDef and the item's field with the same ID.
        lzColList = New System.Data.DataTable

        For Each lzFieldDef In lzFieldList

            ' create columns
            If lzFieldDef.Format <> FieldFormat.RECORDID Then
                ' Formats not listed below, such as plain text and memo, are held as strings.
                lzType = GetType(System.String)

                Select Case lzFieldDef.Format

                    Case FieldFormat.DATE_TIME
                        ' Only DATE_TIME fields of the three date types become DateTime columns; a
                        ' DATE_TIME field of any other type stays a string column.
                        If lzFieldDef.Type = FieldType.DATESTAMP _
                            OrElse lzFieldDef.Type = FieldType.DATETIME _
                            OrElse lzFieldDef.Type = FieldType.TIMESTAMP Then
                            lzType = GetType(System.DateTime)
                        Else
                            lzType = GetType(System.String)
                        End If
                    Case FieldFormat.OPTION_LIST, FieldFormat.RELATIONSHIP, FieldFormat.INCREMENTAL_ID
                        lzType = GetType(System.String)
                    Case FieldFormat.WHOLE_NUMBER
                        ' Held as 64-bit integers to match the CLng conversion used when the rows
                        ' are filled.
                        lzType = GetType(System.Int64)
                    Case FieldFormat.REAL_NUMBER
                        lzType = GetType(System.Double)
                    Case FieldFormat.YES_NO
                        lzType = GetType(System.String)
                End Select

                lzColList.Columns.Add(lzFieldDef.ID, lzType)

            End If
        Next

        ' now add rows
        For Each lzCICurrent In rzCimeraObjects

            ' A fresh array for each item; positions not filled below stay Nothing, which Rows.Add
            ' replaces with the column default, DBNull here because no default is set.
            ReDim lzValues(lzColList.Columns.Count - 1)

            For liPropCntr = 0 To lzColList.Columns.Count - 1

                lzDataCol = lzColList.Columns(liPropCntr)

                ' Every column name is a field ID taken from lzFieldList, so this lookup always
                ' finds a FieldDef.
                lzFLD = lzFieldList(lzDataCol.ColumnName)

                ' A missing field and an empty string are treated alike and leave the cell empty.
                lblnExists = (lzCICurrent.Fields.Exists(lzDataCol.ColumnName) _
                    AndAlso lzCICurrent.Fields(lzDataCol.ColumnName).Value <> "")

                If lblnExists Then

                    Select Case lzFLD.Format

                        Case FieldFormat.OPTION_LIST
                            ' Option values are converted with the cache's ToString, the same
                            ' conversion ResetChanges uses when it puts an original option value
                            ' back.
                            lzValues(liPropCntr) = gzSession.Cache.ToString(lzCICurrent.Fields(lzDataCol.ColumnName).Value)

                        Case FieldFormat.YES_NO
                            ' Produces "True" or "False", matching the items in the BOOLEAN value
                            ' list.
                            lzValues(liPropCntr) = CBool(lzCICurrent.Fields(lzDataCol.ColumnName).Value).ToString

                        Case FieldFormat.WHOLE_NUMBER
                            lzValues(liPropCntr) = CLng(lzCICurrent.Fields(lzDataCol.ColumnName).Value)

                        Case FieldFormat.REAL_NUMBER
                            lzValues(liPropCntr) = CDbl(lzCICurrent.Fields(lzDataCol.ColumnName).Value)

                        Case Else
                            ' Reached only for formats other than the four above, so the field
                            ' type now decides how date values are parsed.
                            Select Case lzFLD.Type

                                Case FieldType.DATESTAMP, FieldType.TIMESTAMP
                                    ' Date-only and time values are parsed directly with CDate.
                                    lzValues(liPropCntr) = CDate(lzCICurrent.Fields(lzDataCol.ColumnName).Value)

                                Case FieldType.DATETIME
                                    ' Date-time values go through CimeraDateTime and are shown in
                                    ' server-local time.
                                    lzValues(liPropCntr) = _
                                         New CimeraDateTime(lzCICurrent.Fields(lzDataCol.ColumnName).Value). _
                                         ToDateAndTime(CimeraDateTime.TimeZoneMode.ServerLocal)

                                Case Else
                                    ' Any other value is copied as text; the column for such a
                                    ' field is a string column, so no conversion is needed.
                                    lzValues(liPropCntr) = lzCICurrent.Fields(lzDataCol.ColumnName).Value

                            End Select

                    End Select

                End If

            Next

            lzColList.Rows.Add(lzValues)

        Next

        ' Marks every row unchanged so the table starts clean; edits are tracked through cell tags
        ' rather than the DataTable's row state.
        lzColList.AcceptChanges()

        Me.UltraGrid1.DataSource = lzColList
        ' Edits are committed to the DataTable when the row changes or the grid loses focus.
        Me.UltraGrid1.UpdateMode = Infragistics.Win.UltraWinGrid.UpdateMode.OnRowChangeOrLostFocus

        ' A single click only selects cells; editing starts on double-click or on typing, handled
        ' by the DoubleClickCell and KeyPress handlers.
        UltraGrid1.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.CellSelect

        ' Extended selection allows several cells to be selected for cut, copy, paste and reset.
        UltraGrid1.DisplayLayout.Override.SelectTypeCell = Infragistics.Win.UltraWinGrid.SelectType.Extended

        For liCNTR = 0 To lzColList.Columns.Count - 1

            lzDataCol = lzColList.Columns(liCNTR)

            lzFLD = lzFieldList(lzDataCol.ColumnName)

            ' Relies on band 0 columns being in the same order as the DataTable columns, index for
            ' index.
            lzGridCol = UltraGrid1.DisplayLayout.Bands(0).Columns(liCNTR)

            lzGridCol.Tag = lzFLD ' keep ref to FieldDef for update later

            ' default format and mask (unless need something different)
            If lzDisplayList.Exists(lzFLD.ID) Then
                ' The display item's label is used when the field has one; otherwise the field's
                ' own name is the caption.
                lzGridCol.Header.Caption = lzDisplayList(lzFLD.ID).DisplayItemLabelTextOrLabelText
            Else
                lzGridCol.Header.Caption = lzFLD.Name
            End If

            ' set format and cell type, value list for dates, numbers, option lists etc...
            Select Case lzFLD.Type
                Case FieldType.DATETIME ' date and time
                    ' "G" shows general date and long time, and the mask accepts both parts.
                    lzGridCol.Format = "G"
                    lzGridCol.MaskInput = "{date} {longtime}"

                Case FieldType.TIMESTAMP ' time
                    ' Time-only fields show and accept just the long time.
                    lzGridCol.Format = "T"
                    lzGridCol.MaskInput = "{longtime}"

                ' Memo fields wrap over several lines and get a vertical scroll bar.
                Case FieldType.U_DATA_MEMO_JOURNAL, FieldType.U_DATA_MEMO_UNLIMITED
                    ' memo
                    lzGridCol.CellMultiLine = Infragistics.Win.DefaultableBoolean.True
                    lzGridCol.VertScrollBar = True

                Case FieldType.OPTION_LIST, FieldType.U_DATA_TERRITORY_NAMES

                    ' Each option-list field gets its own value list, keyed by field ID, holding
                    ' that field's range selections.
                    lzValueList = UltraGrid1.DisplayLayout.ValueLists.Add(lzFLD.ID)

                    ' A blank first item lets the user clear the value.
                    lzValueList.ValueListItems.Add("")

                    For Each lsItem In lzFLD.GetRangeSelectionList
                        lzValueList.ValueListItems.Add(lsItem)
                    Next

                    lzGridCol.ValueList = lzValueList

                Case FieldType.YES_NO

                    ' Shared lists are built on first request by GetValueList and reused by any
                    ' later column of the same kind.
                    lzGridCol.ValueList = GetValueList("BOOLEAN")

                Case FieldType.U_DATA_LIFECYCLE_STATUS

                    lzGridCol.ValueList = GetValueList("STATUS")

                Case FieldType.U_DATA_BUCKET

                    lzGridCol.ValueList = GetValueList("BUCKET")

                Case FieldType.U_DATA_GROUP

                    lzGridCol.ValueList = GetValueList("GROUP")

                Case FieldType.U_DATA_GROUP_USER

                    lzGridCol.ValueList = GetValueList("GROUPUSER")

                Case FieldType.U_DATA_GROUP_OPTIONAL_USER

                    lzGridCol.ValueList = GetValueList("GROUPOPTUSER")

                Case FieldType.U_DATA_USER

                    lzGridCol.ValueList = GetValueList("USER")

            End Select

            ' ID fields and the listed system fields are locked because their values are never
            ' written back.
            Dim lblnReadOnly As Boolean = False

            If lzFLD.Format = FieldFormat.RECORDID _
                    OrElse lzFLD.Format = FieldFormat.INCREMENTAL_ID Then
                lblnReadOnly = True
            Else

                ' columns that never expect to be updated
                Select Case lzFLD.ID
                    Case "FLD:A$CIOBJID", "FLD:O$CITYPE", "FLD:A$CIUPDATED", "FLD:A$CICREATED"
                        lblnReadOnly = True
                    Case "FLD:A$CIVCIID", "FLD:A$CIVERSIONCREATED", "FLD:A$CIVERSIONUPDATED"
                        lblnReadOnly = True
                End Select

            End If

            If lblnReadOnly Then
                ' Disabled cells cannot be activated, and CanEditSelectedCells treats them as not
                ' editable, which blocks cut and paste over them.
                lzGridCol.CellActivation = Infragistics.Win.UltraWinGrid.Activation.Disabled
                lzGridCol.CellAppearance.ForeColor = System.Drawing.Color.Brown
            End If

        Next

        For Each lzGridCol In UltraGrid1.DisplayLayout.Bands(0).Columns
            ' Widths fit only the rows currently visible, then are capped at 450.
            lzGridCol.PerformAutoResize(Infragistics.Win.UltraWinGrid.PerformAutoSizeType.VisibleRows, Infragistics.Win.UltraWinGrid.AutoResizeColumnWidthOptions.All)
            If lzGridCol.Width > 450 Then ' arbitary value!
                lzGridCol.Width = 450
            End If
        Next

        ' Row selectors are shown, and free row sizing lets each row take its own height, which
        ' the minimise and maximise row height commands set.
        Me.UltraGrid1.DisplayLayout.Bands(0).Override.RowSelectors = Infragistics.Win.DefaultableBoolean.True
        Me.UltraGrid1.DisplayLayout.Bands(0).Override.RowSizing = Infragistics.Win.UltraWinGrid.RowSizing.Free

        Return 0

    End Function

    ''' <summary>
    ''' Returns the named value list, building and filling it on first use and returning the
    ''' existing one on later calls. An unknown name yields an empty list with MaxDropDownItems 0.
    ''' </summary>
    Private Function GetValueList(ByVal rstrValueListName As String) As Infragistics.Win.ValueList

        Dim lstrValueListName As String
        Dim lzValueList As Infragistics.Win.ValueList

        ' Normalised so that "user " and "USER" share one list.
        lstrValueListName = rstrValueListName.ToUpper.Trim

        If UltraGrid1.DisplayLayout.ValueLists.Exists(lstrValueListName) Then
            Return UltraGrid1.DisplayLayout.ValueLists(lstrValueListName)
        End If

        lzValueList = UltraGrid1.DisplayLayout.ValueLists.Add(lstrValueListName)

        Select Case lstrValueListName
            Case "BOOLEAN"
                lzValueList.ValueListItems.Add("")
                lzValueList.ValueListItems.Add("True")
                lzValueList.ValueListItems.Add("False")
            ' GROUP lists workflow groups, GROUPUSER lists the groups-and-users entries, and
            ' GROUPOPTUSER combines both, all sorted ascending.
            Case "GROUP", "GROUPUSER", "GROUPOPTUSER"
                lzValueList.SortStyle = Infragistics.Win.ValueListSortStyle.Ascending
                If lstrValueListName = "GROUP" OrElse lstrValueListName = "GROUPOPTUSER" Then
                    Dim lzGroup As Group
                    For Each lzGroup In gzSession.Cache.Groups
                        If lzGroup.IsWorkflow Then lzValueList.ValueListItems.Add(lzGroup.ToString)
                    Next
                End If
                If lstrValueListName = "GROUPUSER" OrElse lstrValueListName = "GROUPOPTUSER" Then
                    Dim lsGroupOrUser As String
                    For Each lsGroupOrUser In mzGroupsAndUsersList
                        ' Each entry is converted with the cache's ToString before being listed.
                        lzValueList.ValueListItems.Add(gzSession.Cache.ToString(lsGroupOrUser))
                    Next
                End If
            Case "USER"
                lzValueList.SortStyle = Infragistics.Win.ValueListSortStyle.Ascending
                Dim lzUser As ZalvaRen.Cimera.Common.User
                For Each lzUser In gzSession.Cache.Users
                    ' Users are listed by full name.
                    lzValueList.ValueListItems.Add(lzUser.FullName)
                Next
            Case "STATUS"
                lzValueList.SortStyle = Infragistics.Win.ValueListSortStyle.Ascending
                Dim lsStatusID As String
                ' Status names come from the lifecycle of the item type held in mzItemType.
                For Each lsStatusID In gzSession.Cache.LifeCycles(mzItemType.LifeCycleObjectID).GetAllStatusIDs()
                    lzValueList.ValueListItems.Add(gzSession.Cache.Statuses(lsStatusID).Name)
                Next
            Case "BUCKET"
                Dim lzBucket As Bucket
                ' Only buckets for this item type are offered, in the order the cache returns
                ' them.
                For Each lzBucket In gzSession.Cache.Buckets.GetAllBucketsForType(mzItemType.ObjectID)
                    lzValueList.ValueListItems.Add(lzBucket.Name)
                Next

        End Select

        ' Caps the drop-down height, e.g. BOOLEAN's 3 items show 3 rows, while 50 users show 20
        ' rows and scroll.
        lzValueList.MaxDropDownItems = Math.Min(lzValueList.ValueListItems.Count, 20)

        Return lzValueList

    End Function

    Private Sub UltraGrid1_AfterRowFilterChanged(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.AfterRowFilterChangedEventArgs) Handles UltraGrid1.AfterRowFilterChanged

        ' Header turns green while a filter with conditions is set, and goes back to the default
        ' colours once all conditions are removed.
        If e.NewColumnFilter.FilterConditions.Count = 0 Then

            e.Column.Header.Appearance.ResetBackColor()
            e.Column.Header.Appearance.ResetBackColor2()

        Else

            e.Column.Header.Appearance.BackColor = System.Drawing.Color.DarkGreen
            e.Column.Header.Appearance.BackColor2 = System.Drawing.Color.Green

        End If

    End Sub

    ''' <summary>
    ''' Records the first change to each cell by storing its original stored value in the cell Tag
    ''' and colouring it; if the cell is later set back to that value, the mark is removed. For
    ''' example, "A" edited to "B" stores A's value and turns the cell salmon; editing it on to "C"
    ''' keeps the mark; editing it back to "A" clears it.
    ''' </summary>
    Private Sub UltraGrid1_BeforeCellUpdate(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.BeforeCellUpdateEventArgs) Handles UltraGrid1.BeforeCellUpdate

        Dim lzNewValue As Object
        Dim lzOldValue As Object
        Dim lzDisplayVal As Object

        lzDisplayVal = e.NewValue
        lzNewValue = e.NewValue

        ' An empty cell arrives as DBNull and is compared as it is, without conversion.
        If Not TypeOf e.NewValue Is System.DBNull Then
            Try
                ' Turns the typed text into stored form; if conversion fails, a message is shown
                ' and the edit is cancelled, so the cell keeps its old value.
                lzNewValue = ItemController.GetFieldValue(mzItemType, CType(e.Cell.Column.Tag, FieldDef), CStr(e.NewValue), mzGroupsAndUsersList)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Data Editor")
                e.Cancel = True
                Exit Sub
            End Try
        End If

        lzOldValue = e.Cell.Value
        If Not TypeOf e.Cell.Value Is System.DBNull Then
            ' The old value is converted in the same way so that both sides are compared in stored
            ' form.
            lzOldValue = ItemController.GetFieldValue(mzItemType, CType(e.Cell.Column.Tag, FieldDef), CStr(e.Cell.Value), mzGroupsAndUsersList)
        End If

        If AreValuesEqual(lzNewValue, lzOldValue) Then
        Else

            ' The first real change keeps the pre-edit value in the Tag; later changes leave that
            ' original in place.
            If e.Cell.Tag Is Nothing Then
                e.Cell.Tag = lzOldValue
                e.Cell.Appearance.BackColor = Color.LightSalmon
            Else
                If AreValuesEqual(lzNewValue, e.Cell.Tag) Then
                    e.Cell.Appearance.Reset()
                    e.Cell.Tag = Nothing
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' True only if both values have the same runtime type and are both DBNull or have equal string
    ''' forms. For example, Long 5 and String "5" are unequal because their types differ, while two
    ''' strings "5" are equal.
    ''' </summary>
    Private Function AreValuesEqual(ByVal rzVal1 As Object, ByVal rzVal2 As Object) As Boolean

        If rzVal1.GetType Is rzVal2.GetType Then

            If TypeOf rzVal1 Is DBNull Then
                Return True
            Else

                If CStr(rzVal1) = CStr(rzVal2) Then
                    Return True
                Else
                    Return False
                End If
            End If

        End If

        Return False

    End Function

    Private Sub UltraGrid1_DoubleClickCell(ByVal sender As System.Object, ByVal e As Infragistics.Win.UltraWinGrid.DoubleClickCellEventArgs) Handles UltraGrid1.DoubleClickCell

        ' Needed because a single click only selects the cell.
        e.Cell.Activate()
        UltraGrid1.PerformAction(Infragistics.Win.UltraWinGrid.UltraGridAction.EnterEditMode)

    End Sub

    Private Sub UltraGrid1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles UltraGrid1.MouseDown

        Dim lzElement As Infragistics.Win.UIElement
        Dim lzCell As Infragistics.Win.UltraWinGrid.UltraGridCell

        ' Only a right click changes the selection.
        If e.Button <> Windows.Forms.MouseButtons.Right Then
            Exit Sub
        End If

        lzElement = UltraGrid1.DisplayLayout.UIElement.ElementFromPoint(New Point(e.X, e.Y))
        lzCell = CType(lzElement.GetContext(GetType(Infragistics.Win.UltraWinGrid.UltraGridCell)), Infragistics.Win.UltraWinGrid.UltraGridCell)

        If Not lzCell Is Nothing Then
            ' A right click on a cell outside the selection replaces the selection with that cell,
            ' so the context menu acts on it; a click inside a multi-cell selection keeps the
            ' whole selection.
            If UltraGrid1.Selected.Cells.Contains(lzCell) = False Then
                UltraGrid1.Selected.Cells.Clear()
                UltraGrid1.Selected.Cells.Add(lzCell)
            End If

        End If

    End Sub

    Private Sub UltraGrid1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles UltraGrid1.KeyDown

        ' Enter while editing commits the edit and moves to the cell below, ready to edit.
        If e.KeyCode = Keys.Enter AndAlso UltraGrid1.ActiveCell IsNot Nothing AndAlso UltraGrid1.ActiveCell.IsInEditMode Then

            UltraGrid1.PerformAction(Infragistics.Win.UltraWinGrid.UltraGridAction.ExitEditMode)
            UltraGrid1.PerformAction(Infragistics.Win.UltraWinGrid.UltraGridAction.BelowCellActivateAllowingEdit)

        ElseIf e.KeyCode = Keys.Enter AndAlso UltraGrid1.Selected.Cells.Count = 1 Then

            ' Enter with exactly one cell selected moves down without editing the current cell.
            UltraGrid1.PerformAction(Infragistics.Win.UltraWinGrid.UltraGridAction.BelowCellActivateAllowingEdit)

        Else
            ' do nothing
        End If

    End Sub

    ''' <summary>
    ''' Typing a printable key with one selected, editable cell starts editing as if the key had
    ''' been typed into the cell.
    ''' </summary>
    Private Sub UltraGrid1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles UltraGrid1.KeyPress

        ' if a valid text key is entered then place in cell and enter edit mode

        If Not Char.IsControl(e.KeyChar) AndAlso UltraGrid1.Selected.Cells.Count = 1 _
                    AndAlso UltraGrid1.ActiveCell IsNot Nothing _
                    AndAlso UltraGrid1.ActiveCell.IsInEditMode = False _
                    AndAlso UltraGrid1.ActiveCell.CanEnterEditMode Then

            UltraGrid1.PerformAction(Infragistics.Win.UltraWinGrid.UltraGridAction.EnterEditMode)

            Dim oEditor As Infragistics.Win.EmbeddableEditorBase = UltraGrid1.ActiveCell.EditorResolved

            ' Editors without text selection just enter edit mode and receive no preset text.
            If oEditor.SupportsSelectableText Then
                ' only do this if it supports text based selection
                oEditor.SelectionStart = 0
                oEditor.SelectionLength = oEditor.TextLength
                ' Masked editors are only cleared, and Handled is left unset, so the key is not
                ' consumed here.
                If TypeOf oEditor Is Infragistics.Win.EditorWithMask Then
                    ' clear any text if has a masked edit
                    oEditor.SelectedText = String.Empty
                Else
                    ' place key into editor and move cursor to end of text
                    oEditor.SelectedText = New String(e.KeyChar, 1)
                    ' Marks the key as handled so it is not inserted a second time.
                    e.Handled = True
                End If
            End If

        End If

    End Sub

    Private Sub Form_DataEditor_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Cancels the close when there are marked changes and the user declines to discard them.
        If Not OkToClose() Then
            e.Cancel = True
        End If

    End Sub

    Private Function OkToClose() As Boolean

        Dim liRC As Integer

        ' No prompt is shown when nothing is marked.
        If Not HasDataBeenChanged() Then Return True


        liRC = MsgBox("There are unsaved changes, are you sure you wish to exit?", MsgBoxStyle.YesNo, "Data Editor")

        If liRC = MsgBoxResult.Yes Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Scans every row and stops at the first changed cell found.
    ''' </summary>
    Private Function HasDataBeenChanged() As Boolean

        Dim lzRow As Infragistics.Win.UltraWinGrid.UltraGridRow

        For Each lzRow In UltraGrid1.Rows

            If IsRowChanged(lzRow) Then
                Return True

            End If

        Next

        Return False

    End Function

    Private Function IsRowChanged(ByVal rzRow As Infragistics.Win.UltraWinGrid.UltraGridRow) As Boolean

        Dim lzCell As Infragistics.Win.UltraWinGrid.UltraGridCell

        For Each lzCell In rzRow.Cells

            If IsCellChanged(lzCell) Then
                Return True
            End If


        Next

        Return False

    End Function

    ''' <summary>
    ''' Clears the change marks and salmon colour of each cell in the row after it has been saved or
    ''' its error has been accepted; the row-level colour is set separately by the caller.
    ''' </summary>
    Private Sub AcceptChanges(ByVal rzRow As Infragistics.Win.UltraWinGrid.UltraGridRow)

        Dim lzCell As Infragistics.Win.UltraWinGrid.UltraGridCell

        For Each lzCell In rzRow.Cells

            lzCell.Tag = Nothing
            lzCell.Appearance.ResetBackColor()

        Next

    End Sub

    Private Sub cmdStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStop.Click
        ' Only takes effect when the update loop next checks the flag, after the current row has
        ' finished.
        mblnCancelUpdate = True
    End Sub

    ''' <summary>
    ''' Saves each changed row in turn, colours it by outcome and disables it so a later run skips
    ''' it. The window closes only after a complete pass. A failed row, or a press of Stop, ends the
    ''' run with the remaining changes left marked.
    ''' </summary>
    Private Sub cmdUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdate.Click

        Dim lzUGR As Infragistics.Win.UltraWinGrid.UltraGridRow
        Dim liRetVal As Integer

        If Not HasDataBeenChanged() Then
            MsgBox("No changes made", MsgBoxStyle.OkOnly, "Data Editor")
            Exit Sub
        End If

        ' Filters are cleared first so that every row is shown while the save walks through them.
        RemoveAllColumnFilters()

        Me.cmdUpdate.Enabled = False
        Me.cmdStop.Visible = True
        mblnCancelUpdate = False

        Try

            For Each lzUGR In UltraGrid1.Rows

                ' Rows disabled by an earlier run, or earlier in this one, are skipped.
                If Not lzUGR.Activation = Infragistics.Win.UltraWinGrid.Activation.Disabled Then

                    If IsRowChanged(lzUGR) Then

                        ' The row being saved is selected and scrolled into view so the user can
                        ' follow progress.
                        SelectAllCellsInRow(lzUGR)

                        UltraGrid1.ActiveRowScrollRegion.ScrollRowIntoView(lzUGR)

                        liRetVal = UpdateItem(lzUGR)

                        Select Case liRetVal

                            ' 1 means the item could not be fetched for update; the user chooses
                            ' to drop this row's changes and go on, or to stop.
                            Case 1 ' no error display as will have been processed inside function

                                If MsgBox("Do you wish to ignore this error and continue processing any remaining changes?", MsgBoxStyle.YesNo, "Data Editor") = MsgBoxResult.Yes Then
                                    AcceptChanges(lzUGR)
                                    ' Ignored rows are marked salmon as a whole, while their cells
                                    ' lose their change marks.
                                    lzUGR.CellAppearance.BackColor = Color.LightSalmon
                                Else
                                    Exit Sub
                                End If

                            ' 2 means the save itself failed; the run stops and the row keeps its
                            ' marks, so it still counts as changed.
                            Case 2
                                Exit Sub

                            Case Else
                                AcceptChanges(lzUGR)
                                ' A successfully saved row turns green.
                                lzUGR.CellAppearance.BackColor = Color.LightGreen

                        End Select

                    Else

                        ' Rows with no changes turn grey but are still disabled below.
                        lzUGR.CellAppearance.BackColor = Color.LightGray
                    End If

                    lzUGR.Activation = Infragistics.Win.UltraWinGrid.Activation.Disabled

                End If

                ' Lets the Stop button's click be handled between rows.
                Application.DoEvents()

                If mblnCancelUpdate Then
                    Exit Sub
                End If

            Next

        Finally
            ' Runs on every exit path, including Exit Sub, so the buttons are always restored.
            Me.cmdUpdate.Enabled = True
            Me.cmdStop.Visible = False
        End Try

        ' Every row handled in the pass has had its marks cleared, so the closing check finds no
        ' marked changes.
        Me.Close()

    End Sub

    ''' <summary>
    ''' Fetches the item for update, copies only the changed cells into it and saves it. Returns 0
    ''' on success, 1 if the fetch failed beyond LockObtained, and 2 if the save failed beyond
    ''' LockObtained. Lower non-zero codes show their error but count as success.
    ''' </summary>
    Private Function UpdateItem(ByVal rzRow As Infragistics.Win.UltraWinGrid.UltraGridRow) As Integer

        Dim lzCell As Infragistics.Win.UltraWinGrid.UltraGridCell
        Dim lzFieldDef As FieldDef
        Dim lsCIOBJID As String
        Dim lzCI As CIObject = Nothing
        Dim lzErrorinfo As ErrorInfo
        Dim liRC As Integer
        Dim lzReason As ReasonInfo

        ' The object ID is read from the grid's own ID column, which is read-only, so it still
        ' holds the loaded value.
        lsCIOBJID = rzRow.Cells("FLD:A$CIOBJID").Text

        lzErrorinfo = New ErrorInfo

        liRC = gzSession.GetCIForUpdate(lsCIOBJID, lzCI, lzErrorinfo)

        If liRC > KeyedCollectionBase.ErrorValues.NoError Then
            ' display error and stop all changes being saved!
            Form_ErrorDisplay.Display(lzErrorinfo)
            ' This check reads the RC stored in the ErrorInfo rather than liRC.
            If lzErrorinfo.RC > KeyedCollectionBase.ErrorValues.LockObtained Then
                Return 1
            End If
        End If

        For Each lzCell In rzRow.Cells

            If IsCellChanged(lzCell) Then

                lzFieldDef = CType(lzCell.Column.Tag, FieldDef)

                ' The cell's display text is converted back to stored form the same way
                ' BeforeCellUpdate converts it.
                lzCI.Fields(lzFieldDef.ID).Value = ItemController.GetFieldValue(mzItemType, lzFieldDef, lzCell.Text, mzGroupsAndUsersList)

            End If

        Next

        lzErrorinfo = New ErrorInfo

        liRC = gzSession.UpdateCI(lzCI, lzReason, lzErrorinfo)

        If liRC > KeyedCollectionBase.ErrorValues.NoError Then
            Form_ErrorDisplay.Display(lzErrorinfo)
            ' Save results above NoError are shown, but only those above LockObtained stop the
            ' run.
            If liRC > KeyedCollectionBase.ErrorValues.LockObtained Then
                Return 2
            End If
        End If

        Return 0


    End Function

    ''' <summary>
    ''' Attaches the context menu only while the pointer is over a cell.
    ''' </summary>
    Private Sub UltraGrid1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles UltraGrid1.MouseMove

        Dim lzElement As Infragistics.Win.UIElement
        Dim lzCell As Infragistics.Win.UltraWinGrid.UltraGridCell

        lzElement = UltraGrid1.DisplayLayout.UIElement.ElementFromPoint(New Point(e.X, e.Y))

        ' Over no element at all, the current menu assignment is left unchanged.
        If lzElement Is Nothing Then Exit Sub

        lzCell = CType(lzElement.GetContext(GetType(Infragistics.Win.UltraWinGrid.UltraGridCell)), Infragistics.Win.UltraWinGrid.UltraGridCell)

        If lzCell Is Nothing Then
            ' Without a cell under the pointer, right-clicking headers or empty space opens no
            ' context menu.
            UltraGrid1.ContextMenuStrip = Nothing
        Else
            UltraGrid1.ContextMenuStrip = ContextMenuStrip1
        End If

    End Sub

    Private Sub ContextMenuStrip1_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip1.Opening
        ' The context menu and the Edit menu apply the same checks to their matching items.
        CopyToolStripMenuItem.Enabled = CanCopy()
        PasteToolStripMenuItem.Enabled = CanPaste()
        CutToolStripMenuItem.Enabled = CanCut()
        ResetChangesToolStripMenuItem.Enabled = CanResetChanges()
    End Sub

    Private Function CanCut() As Boolean

        If UltraGrid1.Selected.Cells.Count = 0 Then Return False

        ' Cutting needs a selection with every cell editable.
        Return CanEditSelectedCells()

    End Function

    Private Function CanPaste() As Boolean

        If UltraGrid1.Selected.Cells.Count = 0 Then Return False

        ' Pasting also needs text on the clipboard.
        If Not Clipboard.ContainsData(DataFormats.Text) Then Return False

        Return CanEditSelectedCells()

    End Function

    ''' <summary>
    ''' False if any selected cell is in a disabled column or a disabled row, such as a row already
    ''' saved. An empty selection gives True, so callers check the count first.
    ''' </summary>
    Private Function CanEditSelectedCells() As Boolean
        Dim lzCell As Infragistics.Win.UltraWinGrid.UltraGridCell
        For Each lzCell In UltraGrid1.Selected.Cells
            If lzCell.Column.CellActivation = Infragistics.Win.UltraWinGrid.Activation.Disabled OrElse _
               lzCell.Row.Activation = Infragistics.Win.UltraWinGrid.Activation.Disabled Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Function CanCopy() As Boolean

        If UltraGrid1.Selected.Cells.Count = 0 Then Return False

        ' Copying is allowed from any selection, including read-only cells.
        Return True

    End Function

    Private Function CanResetChanges() As Boolean
        Dim lzCell As Infragistics.Win.UltraWinGrid.UltraGridCell
        If UltraGrid1.Selected.Cells.Count = 0 Then Return False
        For Each lzCell In UltraGrid1.Selected.Cells
            ' True as soon as one selected cell has a change mark and both its column and its row
            ' still allow editing.
            If Not lzCell.Tag Is Nothing AndAlso lzCell.Column.CellActivation = Infragistics.Win.UltraWinGrid.Activation.AllowEdit AndAlso lzCell.Row.Activation = Infragistics.Win.UltraWinGrid.Activation.AllowEdit Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Each handler serves both the context menu item and the matching Edit menu item.
    ''' </summary>
    Private Sub Paste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PasteToolStripMenuItem.Click, PasteToolStripMenuItem1.Click
        Paste()
    End Sub

    Private Sub Copy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyToolStripMenuItem.Click, CopyToolStripMenuItem1.Click
        Copy()
    End Sub

    Private Sub Cut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CutToolStripMenuItem.Click, CutToolStripMenuItem1.Click
        Cut()
    End Sub

    Private Sub ResetChanges_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ResetChangesToolStripMenuItem.Click, ResetToolStripMenuItem.Click
        Dim lzCell As Infragistics.Win.UltraWinGrid.UltraGridCell
        ' Resets only the selected cells; cells with no change mark are left alone.
        For Each lzCell In UltraGrid1.Selected.Cells
            ResetChanges(lzCell)
        Next
    End Sub

    ''' <summary>
    ''' Resets every cell in the row.
    ''' </summary>
    Private Sub ResetChanges(ByVal rzRow As Infragistics.Win.UltraWinGrid.UltraGridRow)
        Dim lzCell As Infragistics.Win.UltraWinGrid.UltraGridCell
        For Each lzCell In rzRow.Cells
            ResetChanges(lzCell)
        Next
    End Sub

    ''' <summary>
    ''' Writes the original value from the cell Tag back into the cell; ResetChanges itself leaves
    ''' the Tag and the colour untouched.
    ''' </summary>
    Private Sub ResetChanges(ByVal rzCell As Infragistics.Win.UltraWinGrid.UltraGridCell)

        If Not rzCell.Tag Is Nothing Then
            ' DBNull, and values of any format other than option list, go back as stored; option
            ' values are converted back to the form the grid shows.
            If TypeOf rzCell.Tag Is DBNull OrElse CType(rzCell.Column.Tag, FieldDef).Format <> FieldFormat.OPTION_LIST Then
                rzCell.Value = rzCell.Tag
            Else
                rzCell.Value = gzSession.Cache.ToString(DirectCast(rzCell.Tag, String))
            End If
        End If

    End Sub

    Private Function IsCellChanged(ByVal rzCell As Infragistics.Win.UltraWinGrid.UltraGridCell) As Boolean
        ' A cell counts as changed only while its Tag holds an original value.
        Return Not rzCell.Tag Is Nothing
    End Function

    Private Sub Cut()
        ' Cut, Copy and Paste use the grid's built-in clipboard actions on the current selection.
        UltraGrid1.PerformAction(Infragistics.Win.UltraWinGrid.UltraGridAction.Cut)
    End Sub

    Private Sub Copy()
        UltraGrid1.PerformAction(Infragistics.Win.UltraWinGrid.UltraGridAction.Copy)
    End Sub

    Private Sub Paste()
        UltraGrid1.PerformAction(Infragistics.Win.UltraWinGrid.UltraGridAction.Paste)
    End Sub

    Private Sub RemoveAllColumnFiltersToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveAllColumnFiltersToolStripMenuItem.Click
        RemoveAllColumnFilters()
    End Sub

    ''' <summary>
    ''' Clears the conditions of every band 0 filter and resets each header colour, since clearing
    ''' the filters this way does not go through the green-header handler.
    ''' </summary>
    Private Sub RemoveAllColumnFilters()

        Dim lzColFilter As Infragistics.Win.UltraWinGrid.ColumnFilter

        For Each lzColFilter In UltraGrid1.DisplayLayout.Bands(0).ColumnFilters
            lzColFilter.ClearFilterConditions()
            lzColFilter.Column.Header.Appearance.ResetBackColor()
            lzColFilter.Column.Header.Appearance.ResetBackColor2()
        Next

    End Sub

    Private Sub MinimiseRowHeightToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MinimiseRowHeightToolStripMenuItem.Click

        Dim lzRow As Infragistics.Win.UltraWinGrid.UltraGridRow

        For Each lzRow In UltraGrid1.Rows

            ' Shrinks every row to the smallest height the grid allows.
            lzRow.Height = 1

        Next

    End Sub

    Private Sub MaximiseRowHeightToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MaximiseAllRowsToolStripMenuItem.Click

        Dim lzRow As Infragistics.Win.UltraWinGrid.UltraGridRow

        For Each lzRow In UltraGrid1.Rows

            ' Sizes each row to fit its content, which expands multi-line memo cells.
            lzRow.PerformAutoSize()

        Next

    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub SelectAllToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectAllToolStripMenuItem.Click
        ' The array is sized rows times band columns, which assumes each row has one cell per band
        ' column.
        Dim larrCells(UltraGrid1.Rows.Count * UltraGrid1.DisplayLayout.Bands(0).Columns.Count - 1) As Infragistics.Win.UltraWinGrid.UltraGridCell
        Dim liCnt As Integer
        liCnt = 0
        For Each lzRow As Infragistics.Win.UltraWinGrid.UltraGridRow In UltraGrid1.Rows
            For Each lzCell As Infragistics.Win.UltraWinGrid.UltraGridCell In lzRow.Cells
                larrCells(liCnt) = lzCell
                liCnt += 1
            Next
        Next
        ' Adds every cell to the current selection in one call.
        UltraGrid1.Selected.Cells.AddRange(larrCells)
    End Sub

    Private Sub SelectAllCellsInRow(ByVal rzRow As Infragistics.Win.UltraWinGrid.UltraGridRow)
        Dim larrCells(rzRow.Cells.Count - 1) As Infragistics.Win.UltraWinGrid.UltraGridCell
        Dim liCnt As Integer
        liCnt = 0
        For Each lzCell As Infragistics.Win.UltraWinGrid.UltraGridCell In rzRow.Cells
            larrCells(liCnt) = lzCell
            liCnt += 1
        Next
        ' Replaces the current selection with just this row's cells.
        UltraGrid1.Selected.Cells.Clear()
        UltraGrid1.Selected.Cells.AddRange(larrCells)
    End Sub

    Private Sub ResetAllCellsclearChangeToolStripMenuItem_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ResetAllCellsclearChangeToolStripMenuItem.Click
        ' Resets every marked cell in the grid.
        For Each lzRow As Infragistics.Win.UltraWinGrid.UltraGridRow In UltraGrid1.Rows
            ResetChanges(lzRow)
        Next
    End Sub

    Private Sub UndoToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UndoToolStripMenuItem.Click
        ' Undo and Redo use the grid's own edit history.
        UltraGrid1.PerformAction(Infragistics.Win.UltraWinGrid.UltraGridAction.Undo)
    End Sub

    Private Sub RedoToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RedoToolStripMenuItem.Click
        UltraGrid1.PerformAction(Infragistics.Win.UltraWinGrid.UltraGridAction.Redo)
    End Sub

    Private Sub EditToolStripMenuItem_DropDownOpening(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditToolStripMenuItem.DropDownOpening
        ' Mirrors the context menu checks for the matching Edit menu items.
        CopyToolStripMenuItem1.Enabled = CanCopy()
        PasteToolStripMenuItem1.Enabled = CanPaste()
        CutToolStripMenuItem1.Enabled = CanCut()
        ResetToolStripMenuItem.Enabled = CanResetChanges()
    End Sub
End Class
