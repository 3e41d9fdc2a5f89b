Public Class DesktopCoordSysConverterTests
    Private Shared Function NZTM() As DesktopCoordSysConverter
        'the shipped file, from the repo's Daldarix folder above the test output
        Dim sDir As String = AppContext.BaseDirectory
        Do Until System.IO.Directory.Exists(System.IO.Path.Combine(sDir, "Daldarix"))
            sDir = System.IO.Path.GetDirectoryName(sDir.TrimEnd("/"c, "\"c))
        Loop
        Return New DesktopCoordSysConverter(System.IO.Path.Combine(sDir, "Daldarix", "Resources", "NZTM2000.DAT"))
    End Function

    <Fact>
    Public Sub DesktopCoordSys_KnownPointMatchesCs2cs()
        'echo "-41.29 174.78" | cs2cs EPSG:4326 EPSG:2193 gives N 5427521.3834, E 1749045.8029
        Dim dE As Double, dN As Double, dZ As Double
        NZTM().LatLngAlttoENZ(-41.29, 174.78, 100, dE, dN, dZ)
        Assert.InRange(dE, 1749045.8029 - 1, 1749045.8029 + 1)
        Assert.InRange(dN, 5427521.3834 - 1, 5427521.3834 + 1)
        Assert.Equal(100.0, dZ)
    End Sub

    <Fact>
    Public Sub DesktopCoordSys_RoundTripWithinAMillimetre()
        Dim myCoordSys As DesktopCoordSysConverter = NZTM()
        Dim dLat As Double, dLng As Double, dAlt As Double, dE As Double, dN As Double, dZ As Double
        myCoordSys.ENZtoLatLngAlt(1405968.156, 4917356.909, 20, dLat, dLng, dAlt)
        myCoordSys.LatLngAlttoENZ(dLat, dLng, dAlt, dE, dN, dZ)
        Assert.InRange(dE, 1405968.156 - 0.001, 1405968.156 + 0.001)
        Assert.InRange(dN, 4917356.909 - 0.001, 4917356.909 + 0.001)
        Assert.InRange(dLat, -45.87 - 0.0000001, -45.87 + 0.0000001)
    End Sub
End Class
