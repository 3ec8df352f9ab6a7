Namespace Global.POSMySQL.POSControl
    Public Class MyDateTime
        ' The date as a quoted SQL date literal: '2026-11-01'.
        Public Function FormatDate(ByVal day As Integer, ByVal month As Integer, ByVal year As Integer) As String
            Return "'" & year.ToString("0000") & "-" & month.ToString("00") & "-" & day.ToString("00") & "'"
        End Function
    End Class
End Namespace
