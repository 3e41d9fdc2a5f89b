' Transverse Mercator projection on the ellipsoid that a .DAT parameter file defines
' (Krüger n-series, to sixth order in n). The .DAT file holds one KEY=VALUE a line:
' SEMIMAJOR, SEMIMINOR (metres), CENTRALMERIDIAN, LATITUDEOFORIGIN (degrees), SCALE,
' FALSEEASTING, FALSENORTHING (metres). Lines starting with ; or # are comments.
' Heights pass through unchanged.
Public Class DesktopCoordSysConverter
    ''' <summary>
    ''' Set only after the ellipsoid and scale pass the checks in New. While it is False, both
    ''' conversions return at once and leave their ByRef outputs as the caller passed them.
    ''' </summary>
    Private _bLoaded As Boolean = False
    ''' <summary>
    ''' Central meridian in radians. LatLngAlttoENZ subtracts it from the longitude and
    ''' ENZtoLatLngAlt adds it back.
    ''' </summary>
    Private _dLng0 As Double
    Private _dK0 As Double
    Private _dFE As Double
    Private _dFN As Double
    Private _dE As Double        'first eccentricity
    Private _dA As Double        'rectifying radius
    Private _dXi0 As Double      'xi of the latitude of origin
    ''' <summary>
    ''' Index 0 is never read, because both series run j = 1 to 6. _dAlpha holds the forward
    ''' coefficients and _dBeta the inverse ones.
    ''' </summary>
    Private _dAlpha(6) As Double
    Private _dBeta(6) As Double

    Public Sub New(ByVal sDATfile As String)
        Dim dSemiMajor As Double = 0
        Dim dSemiMinor As Double = 0
        Dim dLat0 As Double = 0
        Dim sLine As String
        Dim sKey As String
        Dim dValue As Double

        'a missing or unreadable file leaves the converter unloaded: conversions then leave their outputs as they are
        Try
            For Each sLine In System.IO.File.ReadAllLines(sDATfile)
                sLine = sLine.Trim
                ' Skips blank and comment lines and any line whose "=" is missing or first, so a
                ' key is never empty. A value that does not parse as an invariant-culture number
                ' throws, and the Catch leaves the converter unloaded.
                If sLine = "" Or sLine.StartsWith(";") Or sLine.StartsWith("#") Or sLine.IndexOf("=") < 1 Then Continue For
                sKey = sLine.Substring(0, sLine.IndexOf("=")).Trim.ToUpper
                dValue = Double.Parse(sLine.Substring(sLine.IndexOf("=") + 1).Trim, Globalization.CultureInfo.InvariantCulture)
                Select Case sKey
                    Case "SEMIMAJOR" : dSemiMajor = dValue
                    Case "SEMIMINOR" : dSemiMinor = dValue
                    Case "CENTRALMERIDIAN" : _dLng0 = dValue * Math.PI / 180
                    Case "LATITUDEOFORIGIN" : dLat0 = dValue * Math.PI / 180
                    Case "SCALE" : _dK0 = dValue
                    Case "FALSEEASTING" : _dFE = dValue
                    Case "FALSENORTHING" : _dFN = dValue
                End Select
            Next
        Catch ex As Exception
            Return
        End Try
        ' SCALE starts at 0, so a file without it, or without either axis, stays unloaded.
        If dSemiMajor <= 0 Or dSemiMinor <= 0 Or _dK0 <= 0 Then Return

        ' Third flattening. With a = 6378137 and b = 6356752.314, n = 21384.686 / 12734889.314 ≈
        ' 0.0016792, and the series below use powers of it up to n^6.
        Dim n As Double = (dSemiMajor - dSemiMinor) / (dSemiMajor + dSemiMinor)
        Dim n2 As Double = n * n, n3 As Double = n2 * n, n4 As Double = n3 * n, n5 As Double = n4 * n, n6 As Double = n5 * n
        ' Same example: sqrt(1 − (b/a)²) ≈ sqrt(0.0066944) ≈ 0.0818192.
        _dE = Math.Sqrt(1 - (dSemiMinor * dSemiMinor) / (dSemiMajor * dSemiMajor))
        ' In the example this gives 6378137 / 1.0016792 × (1 + 7.05e-7) ≈ 6367449.1 m, the length
        ' that, with the scale, turns xi and eta into metres.
        _dA = dSemiMajor / (1 + n) * (1 + n2 / 4 + n4 / 64 + n6 / 256)

        _dAlpha(1) = n / 2 - 2 * n2 / 3 + 5 * n3 / 16 + 41 * n4 / 180 - 127 * n5 / 288 + 7891 * n6 / 37800
        _dAlpha(2) = 13 * n2 / 48 - 3 * n3 / 5 + 557 * n4 / 1440 + 281 * n5 / 630 - 1983433 * n6 / 1935360
        _dAlpha(3) = 61 * n3 / 240 - 103 * n4 / 140 + 15061 * n5 / 26880 + 167603 * n6 / 181440
        _dAlpha(4) = 49561 * n4 / 161280 - 179 * n5 / 168 + 6601661 * n6 / 7257600
        _dAlpha(5) = 34729 * n5 / 80640 - 3418889 * n6 / 1995840
        _dAlpha(6) = 212378941 * n6 / 319334400

        _dBeta(1) = n / 2 - 2 * n2 / 3 + 37 * n3 / 96 - n4 / 360 - 81 * n5 / 512 + 96199 * n6 / 604800
        _dBeta(2) = n2 / 48 + n3 / 15 - 437 * n4 / 1440 + 46 * n5 / 105 - 1118711 * n6 / 3870720
        _dBeta(3) = 17 * n3 / 480 - 37 * n4 / 840 - 209 * n5 / 4480 + 5569 * n6 / 90720
        _dBeta(4) = 4397 * n4 / 161280 - 11 * n5 / 504 - 830251 * n6 / 7257600
        _dBeta(5) = 4583 * n5 / 161280 - 108847 * n6 / 3991680
        _dBeta(6) = 20648693 * n6 / 638668800

        _bLoaded = True
        Dim dEta0 As Double
        _dXi0 = 0
        ' Must run after the coefficients are filled, because it uses them. On the central
        ' meridian eta comes out 0 and is dropped. Northings are measured from this xi, so the
        ' latitude of origin maps to FALSENORTHING.
        ProjectToXiEta(dLat0, 0, _dXi0, dEta0)
    End Sub

    'latitude and longitude in radians (longitude from the central meridian) to the series' xi and eta
    Private Sub ProjectToXiEta(ByVal dLat As Double, ByVal dDLng As Double, ByRef dXi As Double, ByRef dEta As Double)
        Dim dTau As Double = Math.Tan(dLat)
        ' sigma and tauC turn tau = tan(lat) into the tangent of the conformal latitude. Atanh
        ' stays finite here because e·sin(lat) is below 1.
        Dim dSigma As Double = Math.Sinh(_dE * Atanh(_dE * dTau / Math.Sqrt(1 + dTau * dTau)))
        Dim dTauC As Double = dTau * Math.Sqrt(1 + dSigma * dSigma) - dSigma * Math.Sqrt(1 + dTau * dTau)
        Dim dXiP As Double = Math.Atan2(dTauC, Math.Cos(dDLng))
        ' On the central meridian sin(dDLng) is 0, so eta' is 0 and xi' is just the conformal
        ' latitude.
        Dim dEtaP As Double = Asinh(Math.Sin(dDLng) / Math.Sqrt(dTauC * dTauC + Math.Cos(dDLng) ^ 2))
        Dim j As Integer
        dXi = dXiP
        dEta = dEtaP
        For j = 1 To 6
            ' Each term is evaluated at the unperturbed xi' and eta', not at the running sums.
            dXi += _dAlpha(j) * Math.Sin(2 * j * dXiP) * Math.Cosh(2 * j * dEtaP)
            dEta += _dAlpha(j) * Math.Cos(2 * j * dXiP) * Math.Sinh(2 * j * dEtaP)
        Next
    End Sub

    Public Sub LatLngAlttoENZ(ByVal dLat As Double, ByVal dLng As Double, ByVal dAlt As Double, ByRef dE As Double, ByRef dN As Double, ByRef dZ As Double)
        If Not _bLoaded Then Return
        Dim dXi As Double, dEta As Double
        ProjectToXiEta(dLat * Math.PI / 180, dLng * Math.PI / 180 - _dLng0, dXi, dEta)
        ' Easting depends only on eta, so a point on the central meridian gives exactly
        ' FALSEEASTING.
        dE = _dFE + _dK0 * _dA * dEta
        dN = _dFN + _dK0 * _dA * (dXi - _dXi0)
        dZ = dAlt
    End Sub

    Public Sub ENZtoLatLngAlt(ByVal dE As Double, ByVal dN As Double, ByVal dZ As Double, ByRef dLat As Double, ByRef dLng As Double, ByRef dAlt As Double)
        If Not _bLoaded Then Return
        ' Undoes the scaling and false offsets of LatLngAlttoENZ to get xi and eta back.
        Dim dXi As Double = (dN - _dFN) / (_dK0 * _dA) + _dXi0
        Dim dEta As Double = (dE - _dFE) / (_dK0 * _dA)
        Dim dXiP As Double = dXi, dEtaP As Double = dEta
        Dim j As Integer
        For j = 1 To 6
            ' The inverse series subtracts the _dBeta terms, evaluated at xi and eta, to recover
            ' the spherical xi' and eta'.
            dXiP -= _dBeta(j) * Math.Sin(2 * j * dXi) * Math.Cosh(2 * j * dEta)
            dEtaP -= _dBeta(j) * Math.Cos(2 * j * dXi) * Math.Sinh(2 * j * dEta)
        Next
        Dim dTauC As Double = Math.Sin(dXiP) / Math.Sqrt(Math.Sinh(dEtaP) ^ 2 + Math.Cos(dXiP) ^ 2)
        Dim dDLng As Double = Math.Atan2(Math.Sinh(dEtaP), Math.Cos(dXiP))
        'conformal to geodetic latitude by Newton's iteration on tau
        Dim dTau As Double = dTauC
        Dim dSigma As Double, dTauI As Double, dDelta As Double
        Dim i As Integer
        For i = 1 To 10
            dSigma = Math.Sinh(_dE * Atanh(_dE * dTau / Math.Sqrt(1 + dTau * dTau)))
            dTauI = dTau * Math.Sqrt(1 + dSigma * dSigma) - dSigma * Math.Sqrt(1 + dTau * dTau)
            ' Newton step on tau: the gap between the wanted and current conformal tangents,
            ' divided by the derivative of the conformal tangent with respect to tau.
            dDelta = (dTauC - dTauI) / Math.Sqrt(1 + dTauI * dTauI) * (1 + (1 - _dE * _dE) * dTau * dTau) / ((1 - _dE * _dE) * Math.Sqrt(1 + dTau * dTau))
            dTau += dDelta
            ' Stops once a step falls below the tolerance, or after ten passes, and keeps the last
            ' tau either way.
            If Math.Abs(dDelta) < 0.000000000001 Then Exit For
        Next
        dLat = Math.Atan(dTau) * 180 / Math.PI
        ' Adds the central meridian back and returns degrees, the same units LatLngAlttoENZ takes.
        dLng = (dDLng + _dLng0) * 180 / Math.PI
        dAlt = dZ
    End Sub

    Private Shared Function Atanh(ByVal x As Double) As Double
        ' Valid only for |x| < 1.
        Return 0.5 * Math.Log((1 + x) / (1 - x))
    End Function

    Private Shared Function Asinh(ByVal x As Double) As Double
        Return Math.Log(x + Math.Sqrt(x * x + 1))
    End Function
End Class
