' A form lets the user pick a CSV file, parse it and pass it to a DataLoader to either validate or
' load it, with progress written to an on-screen message log. Display creates the form, fills the
' log-level list through Initialise and then shows it. The Load event creates the message log, so
' the log does not exist until the form has loaded. The Load and Validate buttons both call
' LoadData and differ only in the flag they pass.
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Controls
Imports Infragistics.Win


Public Class Form_DataLoader

    ''' <summary>
    ''' Created in the Load event and replaced by Clear Log; LoadData writes to it without checking,
    ''' so it must be set before any button click.
    ''' </summary>
    Private mzMessageLog As MessageLog

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        Me.InitializeComponent()
        ' CSV is the default filter, but "All files" lets any file through, so the Csv parse step
        ' decides whether the file is usable.
        Me.FileBrowser.Filter = "Comma separated files (*.csv)|*.csv|All files (*.*)|*.*"
        Me.FileBrowser.Multiselect = False

    End Sub

    Public Shared Sub Display()
        Dim lobjForm As New Form_DataLoader
        lobjForm.Initialise()
        lobjForm.Show()
    End Sub

#Region " Form-specific stuff "
    ''' <summary>
    '''   Initialises the controls in the form
    ''' </summary>
    Private Function Initialise() As Integer

        cboLogLevel.ValueList.ValueListItems.Add(LogLevel.Info, "Info")
        cboLogLevel.ValueList.ValueListItems.Add(LogLevel.Warning, "Warning")
        cboLogLevel.ValueList.ValueListItems.Add(LogLevel.Error, "Error")
        cboLogLevel.ValueList.ValueListItems.Add(LogLevel.Debug, "Debug")
        ' Selecting the first item makes cboLogLevel.Value hold Info until the user changes it,
        ' which gives the casts in LoadData a value.
        cboLogLevel.SelectedIndex = 0
        Return 0
    End Function


    Private Sub cmdBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowse.Click
        If (FileBrowser.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            txtFilepath.Text = FileBrowser.FileName
        End If
    End Sub


    Private Sub cmdLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLoad.Click
        LoadData(False)
    End Sub

    Private Sub cmdValidate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdValidate.Click
        LoadData(True)
    End Sub

    ''' <summary>
    ''' Parse failures are written to the log and end the method early, while errors from the loader
    ''' go to the error dialog instead; in both cases the outer Finally flushes the log.
    ''' </summary>
    Private Sub LoadData(ByVal rblnValidateOnly As Boolean)
        Try

            mzMessageLog.WriteLine("> Parsing file: " & txtFilepath.Text.Trim)
            Dim lobjCsv As Csv = Nothing
            ' Parse the file
            Try
                lobjCsv = New Csv(txtFilepath.Text.Trim)
            Catch ex As CSVParseException
                mzMessageLog.WriteLine("> " & ex.Message)
                ' Exit Sub inside the nested Try still runs the outer Finally, so the parse
                ' message is flushed.
                Exit Sub
            Catch ex As Exception
                mzMessageLog.WriteLine("> " & ex.Message)
                Exit Sub
            End Try

            ' Create a new dataloader object
            Dim lobjDataLoader As New DataLoader(lobjCsv)
            Try

                If rblnValidateOnly = True Then
                    lobjDataLoader.ValidateData(mzMessageLog, DirectCast(cboLogLevel.Value, LogLevel))
                Else
                    lobjDataLoader.LoadData(mzMessageLog, chkContinueAfterFailure.Checked, DirectCast(cboLogLevel.Value, LogLevel))
                End If
            Catch ex As Exception
                Form_ErrorDisplay.Display(CimeraPlugInError.CIP001("Unexpected Error in DataLoader " & Name, ex.ToString, 8, 0))

            End Try
        Finally
            mzMessageLog.Flush()
        End Try
    End Sub

    Private Sub txtFilepath_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFilepath.TextChanged
        ' A path of only spaces, such as "  ", trims to "" and disables both buttons.
        cmdLoad.Enabled = txtFilepath.Text.Trim <> ""
        cmdValidate.Enabled = cmdLoad.Enabled
    End Sub
#End Region

    Private Sub cmdClearLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClearLog.Click
        ' Clearing is done by building a fresh log on the same textbox with the same 50, which
        ' drops the old one.
        mzMessageLog = New MessageLog(txtMessages, 50)
    End Sub

    Private Sub Form_DataLoader_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        mzMessageLog = New MessageLog(txtMessages, 50)

        '--- Now try and load old location & size values.
        Me.LoadLocationAndSize()
    End Sub

    Private Sub txtMessages_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtMessages.KeyUp
        ' Modifiers must equal Control exactly, so Ctrl+Shift+A does not select all.
        If e.KeyCode = Windows.Forms.Keys.A AndAlso e.Modifiers = Windows.Forms.Keys.Control Then
            txtMessages.SelectAll()
        End If
    End Sub
End Class

Public Class HeaderDataException
    Inherits System.Exception

    Public Sub New(ByVal rstrMsg As String)
        MyBase.New(rstrMsg)
    End Sub
End Class

Public Class InvalidDataException
    Inherits System.Exception

    Public Sub New(ByVal rstrMsg As String)
        MyBase.New(rstrMsg)
    End Sub
End Class
