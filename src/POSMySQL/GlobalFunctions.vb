Namespace Global.POSMySQL
    ' stReports imports it; nothing of it is used.
    Public Module GlobalFunctions
    End Module
End Namespace
