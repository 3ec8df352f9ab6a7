Namespace Global.POSMySQL.POSControl
    ' stReports only creates it.
    Public Class CCategory
    End Class
End Namespace
