Namespace Global.pelrito
    Public Class clsJFLtoPostGIS
    End Class
    Public Class clsJFLtoMXD
    End Class
End Namespace
