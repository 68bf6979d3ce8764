Imports Cimera_Plugins_Dataloader
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Controls

' The session and the forms are shared by the whole process, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens the sample repository for each test, and drives the plug-ins' forms as a user would.
''' </summary>
Public Module TestSupport

    Public Function OpenSampleSession() As Session
        For Each lzForm As Form In Application.OpenForms.Cast(Of Form).ToArray
            lzForm.Dispose()
        Next
        gzSession = New Session(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "repository.xml"))
        Return gzSession
    End Function

    Public Function FindControl(Of T As Control)(ByVal rzForm As Form, ByVal rstrName As String) As T
        Return CType(rzForm.Controls.Find(rstrName, True)(0), T)
    End Function

    Public Function OpenForm(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T).Last
    End Function

    ''' <summary>
    ''' Runs the CSV text through the Data Loader window: path, log level (its list index), the
    ''' continue box, then Validate or Load. Returns the log.
    ''' </summary>
    Public Function RunDataLoader(ByVal rstrCsv As String, ByVal rblnValidate As Boolean, Optional ByVal rintLevelIndex As Integer = 0, _
                                  Optional ByVal rblnContinue As Boolean = False) As String
        Dim lstrPath As String = IO.Path.GetTempFileName
        IO.File.WriteAllText(lstrPath, rstrCsv)
        Form_DataLoader.Display()
        Dim lzForm As Form_DataLoader = OpenForm(Of Form_DataLoader)()
        FindControl(Of TextBox)(lzForm, "txtFilepath").Text = lstrPath
        FindControl(Of Infragistics.Win.UltraWinEditors.UltraComboEditor)(lzForm, "cboLogLevel").SelectedIndex = rintLevelIndex
        FindControl(Of CheckBox)(lzForm, "chkContinueAfterFailure").Checked = rblnContinue
        FindControl(Of Button)(lzForm, If(rblnValidate, "cmdValidate", "cmdLoad")).PerformClick()
        Return FindControl(Of TextBox)(lzForm, "txtMessages").Text
    End Function

    Public Function GetItem(ByVal rstrObjectID As String) As CIObject
        Dim lzCI As CIObject = Nothing
        gzSession.GetCIForUpdate(rstrObjectID, lzCI, New ErrorInfo)
        Return lzCI
    End Function

    ''' <summary>
    ''' Closes the next modal dialog (a message box or the error dialog) once it is up, so no test
    ''' waits on it. The list receives the dialog's title and its controls' texts.
    ''' </summary>
    Public Function DismissNextDialog() As List(Of String)
        Dim lzSeen As New List(Of String)
        Dim lzTimer As New Timer With {.Interval = 200}
        AddHandler lzTimer.Tick, Sub()
                                     For Each lzForm As Form In Application.OpenForms.Cast(Of Form).Where(Function(rzForm) rzForm.Modal).ToArray
                                         lzTimer.Stop()
                                         lzSeen.Add(lzForm.Text)
                                         lzSeen.AddRange(lzForm.Controls.Cast(Of Control).Select(Function(rzControl) rzControl.Text))
                                         lzForm.Close()
                                     Next
                                 End Sub
        lzTimer.Start()
        Return lzSeen
    End Function

End Module
