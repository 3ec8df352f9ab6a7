Namespace Global.POSMySQL.POSControl
    ' stReports only creates it.
    Public Class FormatText
    End Class
End Namespace
