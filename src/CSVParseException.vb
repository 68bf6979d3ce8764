''' <summary>
''' Parse failure whose message joins the line number, that line's text and the reason.
''' </summary>
Public Class CSVParseException
    Inherits Exception

    Public Sub New(ByVal rintLine As Integer, ByVal rstrLine As String, ByVal rstrMsg As String)
        MyBase.New("CSV parsing failed on line " & rintLine & ":" & vbNewLine & rstrLine & vbNewLine & rstrMsg)
    End Sub
End Class
