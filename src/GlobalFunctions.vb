Namespace Global.POSMySQL.GlobalFunctions

    ' ConfigProperty only creates these two; it calls none of their members.
    Public Class MyDateTime
    End Class

    Public Class FormatText
    End Class
End Namespace
