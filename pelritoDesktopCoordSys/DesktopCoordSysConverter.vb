Public Class DesktopCoordSysConverter
End Class
