Imports Cimera_Plugins_Dataloader
Imports HostExample
Imports ZalvaRen.Cimera.Controls

''' <summary>
''' The plug-ins as the host example offers them: the Data Loader's menu entry and its window's
''' path box, and the Data Editor for a selection of one item type.
''' </summary>
Public Class HostExampleTests

    Public Sub New()
        ' Each test gets a fresh sample session, and any forms left open by an earlier test are
        ' disposed.
        OpenSampleSession()
    End Sub

    Private Shared Function MenuItem(ByVal rzHost As Form_Host, ByVal rstrMenu As String, ByVal rstrItem As String) As ToolStripMenuItem
        Dim lzMenu As ToolStripMenuItem = rzHost.MainMenuStrip.Items.OfType(Of ToolStripMenuItem).Single(Function(rzItem) rzItem.Text = rstrMenu)
        lzMenu.ShowDropDown()
        ' Single throws unless exactly one entry has the text, so each lookup also checks that the
        ' menu and entry names are unique.
        Return lzMenu.DropDownItems.OfType(Of ToolStripMenuItem).Single(Function(rzItem) rzItem.Text = rstrItem)
    End Function

    <Fact>
    Public Sub DataLoaderIsOfferedToAdministratorsAndItsMembersAndOpensAtInfo()
        ' Of these four users, only loader and admin get the Data Loader entry enabled. Each
        ' enabled entry is clicked, leaving the loader window open for the checks below.
        For Each lstrUserid As String In {"viewer", "editor", "loader", "admin"}
            Dim lzItem As ToolStripMenuItem = MenuItem(New Form_Host(Program.FindUser(lstrUserid)), "Data Management", "Data Loader")
            Assert.Equal(lstrUserid = "loader" OrElse lstrUserid = "admin", lzItem.Enabled)
            Assert.Equal("Loads items into Cimera", lzItem.ToolTipText)
            If lzItem.Enabled Then lzItem.PerformClick()
        Next

        Dim lzForm As Form_DataLoader = OpenForm(Of Form_DataLoader)()
        Dim lzLevel As Infragistics.Win.UltraWinEditors.UltraComboEditor = FindControl(Of Infragistics.Win.UltraWinEditors.UltraComboEditor)(lzForm, "cboLogLevel")
        Assert.True(lzForm.Visible)
        ' The window opens at the Info level, shown as text and held as the LogLevel value, with
        ' four levels to choose from.
        Assert.Equal("Info", lzLevel.Text)
        Assert.Equal(LogLevel.Info, lzLevel.Value)
        Assert.Equal(4, lzLevel.Items.Count)
    End Sub

    <Fact>
    Public Sub LoadAndValidateNeedAPath()
        Form_DataLoader.Display()
        Dim lzForm As Form_DataLoader = OpenForm(Of Form_DataLoader)()
        Dim lzPath As TextBox = FindControl(Of TextBox)(lzForm, "txtFilepath")
        ' A path of only spaces counts as empty, so both buttons stay disabled.
        For Each lstrPath As String In {"items.csv", "   ", ""}
            lzPath.Text = lstrPath
            Assert.Equal(lstrPath.Trim <> "", FindControl(Of Button)(lzForm, "cmdLoad").Enabled)
            Assert.Equal(lstrPath.Trim <> "", FindControl(Of Button)(lzForm, "cmdValidate").Enabled)
        Next
    End Sub

    <Fact>
    Public Sub DataEditorIsOfferedForOneItemTypeToAdministratorsAndItsMembers()
        ' Each case is a user, the rows to select in the host's list, and whether the Data Editor
        ' entry should then be enabled. Admin's four cases differ only in which rows are selected.
        Dim lzCases(,) As Object = {{"admin", New Integer() {0, 1}, True}, {"editor", New Integer() {0, 1}, True}, {"viewer", New Integer() {0, 1}, False}, _
                                     {"admin", New Integer() {0, 2}, False}, {"admin", New Integer() {2, 3}, True}, {"admin", New Integer() {3, 4}, False}}
        For liCase As Integer = 0 To lzCases.GetUpperBound(0)
            Dim lzHost As New Form_Host(Program.FindUser(CStr(lzCases(liCase, 0))))
            For Each liIndex As Integer In CType(lzCases(liCase, 1), Integer())
                lzHost.Controls.OfType(Of ListView).Single.Items(liIndex).Selected = True
            Next
            Dim lzItem As ToolStripMenuItem = MenuItem(lzHost, "&Actions", "Data Editor")
            Assert.Equal(CBool(lzCases(liCase, 2)), lzItem.Enabled)
            If lzItem.Enabled Then lzItem.PerformClick()
        Next
        ' Three cases are enabled and each click opens its own editor window, so three are open at
        ' the end.
        Assert.Equal(3, Application.OpenForms.OfType(Of Form_DataEditor).Count)
    End Sub

End Class
