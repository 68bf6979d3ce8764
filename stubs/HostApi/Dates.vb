' Stands in for the host program's API (ZalvaRen.Cimera.Common): dates and times in their stored form.
Imports System.Globalization

Namespace ZalvaRen.Cimera.Common

    ''' <summary>
    ''' A date, stored as yyyy-MM-dd.
    ''' </summary>
    Public Class CimeraDate
        Private mzDate As Date

        Public Sub New(ByVal rzDate As Date)
            mzDate = rzDate
        End Sub

        Public Overrides Function ToString() As String
            Return mzDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' A time of day, stored as HH:mm:ss.
    ''' </summary>
    Public Class CimeraTime
        Private mzTime As Date

        Public Sub New(ByVal rzTime As Date)
            mzTime = rzTime
        End Sub

        Public Overrides Function ToString() As String
            Return mzTime.ToString("HH:mm:ss", CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' A date and time, stored as yyyy-MM-dd HH:mm:ss. Client and server share this machine's
    ''' local time, so no mode shifts it.
    ''' </summary>
    Public Class CimeraDateTime

        Public Enum TimeZoneMode
            ClientTime
            ServerLocal
        End Enum

        Private Const mstrStoredFormat As String = "yyyy-MM-dd HH:mm:ss"
        Private mzDateTime As Date

        Public Sub New(ByVal rzDateTime As Date, ByVal rzMode As TimeZoneMode)
            mzDateTime = rzDateTime
        End Sub

        Public Sub New(ByVal rstrStored As String)
            mzDateTime = Date.ParseExact(rstrStored, mstrStoredFormat, CultureInfo.InvariantCulture)
        End Sub

        Public Function ToDateAndTime(ByVal rzMode As TimeZoneMode) As Date
            Return mzDateTime
        End Function

        Public Overrides Function ToString() As String
            Return mzDateTime.ToString(mstrStoredFormat, CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
