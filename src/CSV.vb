Imports ZalvaRen.Cimera.Common

Public Class Csv
#Region " Constructor "
    Public Sub New(ByVal rstrFilePath As String)
        MyBase.New()

        ' A missing path becomes FileNotFoundException here rather than an error from File.Open.
        If System.IO.File.Exists(rstrFilePath) = False Then
            Throw New IO.FileNotFoundException("File not found", rstrFilePath)
        End If

        Dim files As System.IO.FileStream = Nothing
        Dim sr As System.IO.StreamReader = Nothing
        Try
            ' FileShare.ReadWrite lets the file be read while another process still has it open
            ' for writing.
            files = System.IO.File.Open(rstrFilePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            sr = New IO.StreamReader(files)
            ' The appended CrLf makes sure the last row is closed even when the file has no
            ' trailing newline.
            Parse(sr.ReadToEnd & vbCrLf)
        Finally
            If sr Is Nothing = False Then sr.Close()
            If files Is Nothing = False Then files.Close()
        End Try

    End Sub
#End Region

#Region " Private Methods "
    ''' <summary>
    ''' These states drive the character-by-character parser in Parse.
    ''' </summary>
    Private Enum ParseStatus
        NotInValue              ' Can use extra ws, cr, lf here
        InValue                 ' Only terminators here are comma, cr, lf
        InQuotedValue           ' Only terminator is a single double-quote. Everything else added to value
        AfterQuotedValue        ' Within the quoted value, a double quote appends a double-quote to the value here
                                ' Can use extra ws, cr, lf here
                                ' No further values allowed after the first terminator
    End Enum

    Private Sub Parse(ByVal rstrText As String)

        ' The pad space plus the appended CrLf keep the quote lookahead inside the array. The loop
        ' stops before the final LF and the pad, so every index it reads exists. Example: "a,b"
        ' becomes "a,b\r\n ", which has upper bound 5, so intUpper is 4. Indices 0 to 3 are read,
        ' and the CR at index 3 closes row [a, b].
        Dim text() As Char = (rstrText & " ").ToCharArray
        Dim intUpper As Integer = text.GetUpperBound(0) - 1
        Dim zCurrentRow As New CsvRow
        Dim zStatus As ParseStatus = ParseStatus.NotInValue
        Dim intIndex As Integer = 0
        Dim strCurrentValue As String = ""
        Dim intLine As Integer = 1
        Dim intLineStart As Integer = 0

        ' An empty file becomes "\r\n " and yields no rows. Every stored row has at least one
        ' value, so callers can read Item(0).
        While intIndex < intUpper
            Dim zChar As Char = text(intIndex)

            Select Case zStatus
                Case ParseStatus.NotInValue
                    Select Case zChar
                        Case " "c
                            ' Just ignore whitespace
                        Case vbCr, vbLf
                            ' Carriage-return or line-feed is the new-line, so
                            ' mark the current row as ended, if it's had anything in it 
                            ' (ignore blank lines)                      
                            If zCurrentRow.Values.Count > 0 Then
                                ' A row ending in a comma gets an empty last value, so "a," gives
                                ' [a, ""]. The LF of a CRLF pair reaches here with an empty row
                                ' and is ignored.
                                zCurrentRow.Values.Add("")
                                Rows.Add(zCurrentRow)
                                zCurrentRow = New CsvRow
                            End If

                        Case ","c
                            ' This is an empty value
                            zCurrentRow.Values.Add("")
                        Case """"c
                            ' We're about to get a quoted value (which may include the terminator characters)
                            strCurrentValue = ""
                            zStatus = ParseStatus.InQuotedValue
                        Case Else
                            ' All else we'll add to the current value
                            strCurrentValue = zChar
                            zStatus = ParseStatus.InValue
                    End Select

                Case ParseStatus.InValue
                    Select Case zChar
                        Case ","c
                            ' We've hit the end of this value
                            zCurrentRow.Values.Add(strCurrentValue.Trim)
                            zStatus = ParseStatus.NotInValue
                        Case vbCr, vbLf
                            ' We've hit the end of this row
                            zCurrentRow.Values.Add(strCurrentValue.Trim)
                            Rows.Add(zCurrentRow)
                            zCurrentRow = New CsvRow
                            zStatus = ParseStatus.NotInValue
                        Case """"c
                            ' Double quotes never allowed in value
                            Throw New CSVParseException(intLine, ExtractLine(rstrText, intLineStart), "Quote found mid-value. Quotes must be represented by two consecutive quotes within quoted value")
                        Case Else
                            ' Add the character to the currrent value
                            strCurrentValue &= zChar
                    End Select

                Case ParseStatus.InQuotedValue
                    ' The only non-valid char in a quoted value is a single double quote
                    Select Case zChar
                        Case """"c
                            ' See if that quote is followed by another quote
                            If text(intIndex + 1) = """"c Then
                                ' Yes, so add a quote
                                strCurrentValue &= zChar
                                ' The doubled quote is consumed here, so the loop's own increment
                                ' moves past both quotes.
                                intIndex = intIndex + 1
                            Else
                                ' No, so that's the end of the value - add it
                                zCurrentRow.Values.Add(strCurrentValue)
                                zStatus = ParseStatus.AfterQuotedValue
                            End If
                        Case Else
                            ' All else just gets added to the current value
                            ' But we need to convert LF to CRLF
                            If zChar = vbLf AndAlso strCurrentValue.EndsWith(vbCr) = False Then
                                strCurrentValue &= vbCr
                            End If
                            strCurrentValue &= zChar
                    End Select

                Case ParseStatus.AfterQuotedValue
                    Select Case zChar
                        Case " "c
                        Case ","c
                            ' Just wait for either the row to end, or the start of another value
                            zStatus = ParseStatus.NotInValue
                        Case vbCr, vbLf
                            ' We've hit the end of this row which has a quoted value in it
                            ' Don't bother adding a new row if the only other row was empty
                            If zCurrentRow.Values.Count > 0 Then
                                Rows.Add(zCurrentRow)
                                zCurrentRow = New CsvRow
                            End If
                            zStatus = ParseStatus.NotInValue
                        Case Else
                            ' All else is an error
                            Throw New CSVParseException(intLine, ExtractLine(rstrText, intLineStart), "Characters found beyond the end of a quoted value")
                    End Select
            End Select

            ' Increment our global parse location
            intIndex = intIndex + 1

            ' Keep track of where we are
            If zChar = vbLf Then
                ' Line numbers count LFs, including those inside quoted values, so error reports
                ' match the file's physical lines.
                intLine = intLine + 1
                intLineStart = intIndex
            End If
        End While

    End Sub

    ''' <summary>
    ''' Gets the text of the failing line, up to the next CR, for the parse error message.
    ''' </summary>
    Private Shared Function ExtractLine(ByRef rstrText As String, ByVal rintLineStart As Integer) As String
        Dim intEnd As Integer = rstrText.IndexOf(vbCr, rintLineStart)
        If intEnd = 0 Then
            Return rstrText.Substring(rintLineStart)
        Else
            Return rstrText.Substring(rintLineStart, intEnd - rintLineStart)
        End If
    End Function
#End Region

#Region " Public Properties "
    ''' <summary>
    ''' Each entry is one logical row. A row can span several physical lines when a quoted value
    ''' contains newlines.
    ''' </summary>
    Public Rows As New List(Of CsvRow)

#End Region

End Class
