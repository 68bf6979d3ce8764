''' <summary>
''' Buffers log lines in memory and pushes them to a text box in batches. WriteLine appends each
''' line to the buffer and counts it. Once the count passes the auto-flush threshold, Flush replaces
''' the whole box text with the buffer, moves the caret to the end and scrolls there. Clear creates
''' the buffer, so it must run before any WriteLine; the constructor calls it for that reason.
''' </summary>
Public Class MessageLog

    Private mzTextBox As System.Windows.Forms.TextBox
    Private mzLogMessages As System.Text.StringBuilder
    Private mintAutoFlushLineCount As Integer
    Private mintLinesSinceFlush As Integer
    '---------------------------------------------------------------------------------
    Public Sub New(ByVal rzTextbox As System.Windows.Forms.TextBox, _
                   ByVal rintAutoFlushLineCount As Integer)

        mzTextBox = rzTextbox
        mintAutoFlushLineCount = rintAutoFlushLineCount
        Clear()

    End Sub
    '---------------------------------------------------------------------------------
    Public Sub Clear()

        mzTextBox.Text = ""
        mzLogMessages = New System.Text.StringBuilder
        mintLinesSinceFlush = 0

    End Sub
    '---------------------------------------------------------------------------------
    Public Sub WriteLine(ByVal rstrMsg As String)

        mzLogMessages.Append(rstrMsg & vbCrLf)
        mintLinesSinceFlush += 1
        ' The test is strictly greater-than: with a threshold of 10 the eleventh line triggers the
        ' flush, and a threshold of zero or less flushes on every line.
        If mintLinesSinceFlush > mintAutoFlushLineCount Then Flush()

    End Sub
    '---------------------------------------------------------------------------------
    Public Sub Flush()

        ' The box is rewritten with everything buffered since Clear, not just the new lines, so
        ' earlier output stays visible.
        mzTextBox.Text = mzLogMessages.ToString
        mzTextBox.SelectionStart = mzTextBox.Text.Length
        mzTextBox.ScrollToCaret()
        mzTextBox.Refresh()
        mintLinesSinceFlush = 0

    End Sub
    '---------------------------------------------------------------------------------
End Class
