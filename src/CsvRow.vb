' Holds one parsed CSV row's field values in order.
Imports ZalvaRen.Cimera.Common

Public Class CsvRow
    Public Values As New Strings
End Class
