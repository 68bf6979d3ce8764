' The start: the host example's main window, which lists the repository's items and offers the plug-ins.
Imports Cimera_Plugins_Dataloader
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Controls

''' <summary>
''' Offers each standard plug-in in a menu named by its Category, and each object action in the
''' Actions menu and the list's context menu, enabled as the plug-in's IsSupporting says for the
''' logged-on user and the selected items (an action needs a selection). The list refreshes when a plug-in's window closes.
''' </summary>
Public Class Form_Host
    Inherits Form

    ''' <summary>
    ''' The logged-on user, fixed for the window's life; each IsSupporting check is asked about this
    ''' user.
    ''' </summary>
    Private mzUser As User
    ''' <summary>
    ''' Fetched once in the constructor for the user's object id and reused for every IsSupporting
    ''' check, so later changes to the user's memberships are not seen here.
    ''' </summary>
    Private mzPrivileges As MemberPrivileges
    Private mzStandardPlugIns() As CimeraPlugInStandard = {New DataLoaderPlugIn}
    Private mzActionPlugIns() As CimeraPlugInObjectAction = {New DataEditorPlugIn}
    ''' <summary>
    ''' Kept in step with lvwItems row by row: the item at index i is shown by row i, and
    ''' GetSelection depends on this.
    ''' </summary>
    Private mzItems As New List(Of CIObject)

    Friend WithEvents lvwItems As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False}
    Friend WithEvents mnuActions As New ToolStripMenuItem("&Actions")
    Friend WithEvents mnuContext As New ContextMenuStrip

    Public Sub New(ByVal rzUser As User)
        MyBase.New()
        mzUser = rzUser
        mzPrivileges = gzSession.GetMemberPrivileges(rzUser.ObjectID)
        Text = "Host example - " & rzUser.FullName
        Size = New Size(640, 400)
        lvwItems.Columns.Add("Name", 240)
        lvwItems.Columns.Add("Item Type", 160)
        lvwItems.Columns.Add("ID", 120)
        lvwItems.ContextMenuStrip = mnuContext

        Dim lzMenu As New MenuStrip
        For Each lzPlugIn As CimeraPlugInStandard In mzStandardPlugIns
            ' Plug-ins with the same Category share one top-level menu, found by its text; a new
            ' menu is made only for a Category not seen yet.
            Dim lzCategory As ToolStripMenuItem = lzMenu.Items.OfType(Of ToolStripMenuItem).FirstOrDefault(Function(rzItem) rzItem.Text = lzPlugIn.Category)
            If lzCategory Is Nothing Then
                lzCategory = New ToolStripMenuItem(lzPlugIn.Category)
                lzMenu.Items.Add(lzCategory)
            End If
            ' The menu item's lambda captures this local, so each item runs its own plug-in.
            Dim lzStandard As CimeraPlugInStandard = lzPlugIn
            Dim lzItem As New ToolStripMenuItem(lzPlugIn.GetDescription, Nothing, Sub() RunPlugIn(Function() lzStandard.Execute()))
            lzItem.ToolTipText = lzPlugIn.ToolTipText
            ' Checked once here, without a selection; standard plug-ins are not checked again
            ' later.
            lzItem.Enabled = lzPlugIn.IsSupporting(mzUser, mzPrivileges)
            lzCategory.DropDownItems.Add(lzItem)
        Next
        lzMenu.Items.Add(mnuActions)
        For Each lzPlugIn As CimeraPlugInObjectAction In mzActionPlugIns
            ' Two separate items are made per plug-in, one for the Actions menu and one for the
            ' context menu, because a ToolStripItem belongs to only one strip.
            mnuActions.DropDownItems.Add(NewActionItem(lzPlugIn))
            mnuContext.Items.Add(NewActionItem(lzPlugIn))
        Next
        Controls.Add(lvwItems)
        ' The menu is added after the filling list, so it docks to the top first and the list
        ' takes the remaining space.
        Controls.Add(lzMenu)
        MainMenuStrip = lzMenu
        RefreshItems()
    End Sub

    Private Function NewActionItem(ByVal rzPlugIn As CimeraPlugInObjectAction) As ToolStripMenuItem
        ' The selection is read when the item is clicked. Tag carries the plug-in so EnableActions
        ' can ask its IsSupporting.
        Return New ToolStripMenuItem(rzPlugIn.GetDescription, Nothing, Sub() RunPlugIn(Function() rzPlugIn.Execute(GetSelection()))) With {.Tag = rzPlugIn}
    End Function

    ''' <summary>
    ''' Lists every stored item, through a query on all item types. A version may have no name.
    ''' </summary>
    Public Sub RefreshItems()
        ' Collects the id of every cached item type (CITypes is 1-based), so the query asks for
        ' items of any type.
        Dim lzTypes As New Strings
        For liIndex As Integer = 1 To gzSession.Cache.CITypes.Count
            lzTypes.Add(gzSession.Cache.CITypes(liIndex).ObjectID)
        Next
        Dim lzWhere As New QueryOR
        lzWhere.QueryBlocks.Add(New QueryAND(New QueryCondition("FLD:O$CITYPE", QueryCondition.QueryOperator.Includes, lzTypes)))
        Dim lzFound As New LiveObjects
        ' Any query error goes into a throwaway ErrorInfo and is not shown; on failure the list
        ' simply shows what was found.
        gzSession.Query(New CIQuery(CIObject.CIObjectType.MultiType, ge_CIDetail.Standard, ge_CIDetail.Standard, ge_CIDetail.Standard, lzWhere), lzFound, New ErrorInfo)

        mzItems.Clear()
        lvwItems.Items.Clear()
        For liIndex As Integer = 1 To lzFound.Count
            Dim lzCI As CIObject = lzFound.GetLiveObject(liIndex)
            mzItems.Add(lzCI)
            ' The name column is left empty when the item has no name field.
            lvwItems.Items.Add(New ListViewItem({If(lzCI.Fields.Exists("FLD:A$CINAME"), lzCI.Fields("FLD:A$CINAME").Value, ""), gzSession.Cache.CITypes(lzCI.CIType).Name, lzCI.ObjectID}))
        Next
    End Sub

    Public Function GetSelection() As CimeraObjects
        Dim lzSelection As New CimeraObjects
        ' Row indices map straight into mzItems because RefreshItems fills both in the same order.
        For Each liIndex As Integer In lvwItems.SelectedIndices
            lzSelection.Add(mzItems(liIndex))
        Next
        Return lzSelection
    End Function

    ''' <summary>
    ''' Runs a plug-in; each window it opens refreshes the list when it closes.
    ''' </summary>
    Private Sub RunPlugIn(ByVal rzExecute As Func(Of Integer))
        ' A snapshot of the open windows, so that afterwards Except leaves only the windows this
        ' plug-in opened and still has open. A window it showed and closed before returning gets
        ' no handler.
        Dim lzOpenBefore As Form() = Application.OpenForms.Cast(Of Form).ToArray
        Dim liRC As Integer = rzExecute()
        ' Only codes above cpiError are reported; cpiError and lower pass silently.
        If liRC > CimeraPlugInResults.cpiError Then MessageBox.Show("The plug-in returned " & liRC, Text)
        ' ToArray fixes the list before handlers are attached.
        For Each lzForm As Form In Application.OpenForms.Cast(Of Form).Except(lzOpenBefore).ToArray
            AddHandler lzForm.FormClosed, Sub() RefreshItems()
        Next
    End Sub

    Private Sub EnableActions(ByVal rzItems As ToolStripItemCollection)
        Dim lzSelection As CimeraObjects = GetSelection()
        For Each lzItem As ToolStripItem In rzItems
            ' With an empty selection AndAlso skips the plug-in's check. Every item in both menus
            ' comes from NewActionItem, so its Tag holds its plug-in.
            lzItem.Enabled = lzSelection.Count > 0 AndAlso CType(lzItem.Tag, CimeraPlugInObjectAction).IsSupporting(mzUser, mzPrivileges, lzSelection)
        Next
    End Sub

    ''' <summary>
    ''' Re-checked on each opening, because the selection may have changed since the last one.
    ''' </summary>
    Private Sub mnuActions_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles mnuActions.DropDownOpening
        EnableActions(mnuActions.DropDownItems)
    End Sub

    Private Sub mnuContext_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles mnuContext.Opening
        EnableActions(mnuContext.Items)
    End Sub
End Class
