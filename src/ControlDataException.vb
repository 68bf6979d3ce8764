''' <summary>
''' Exception that carries only a caller-supplied message, passed straight to Exception.
''' </summary>
Public Class ControlDataException
    Inherits Exception

    Public Sub New(ByVal rstrMsg As String)
        MyBase.New(rstrMsg)
    End Sub
End Class
