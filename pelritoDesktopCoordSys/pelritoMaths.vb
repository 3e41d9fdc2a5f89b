''' <summary>
''' Points, rectangles and the WKT text that job files (JFL) keep in _GEOM. Geometries are written
''' as POINT(x y), LINESTRING(x y,x y,...) and, for closed lines, POLYGON(x y,...) with one pair of
''' brackets; coordinates are E,N(,L) with three decimals and a dot. The level is written only when
''' some point has one (not 0).
''' </summary>
Public Module pelritoMaths
    Public Class dPT
        Public X As Double
        Public Y As Double
    End Class
    Public Class dPT3d
        Public X As Double
        Public Y As Double
        Public Z As Double
        Public Sub New(ByVal dX As Double, ByVal dY As Double, ByVal dZ As Double)
            X = dX
            Y = dY
            Z = dZ
        End Sub
    End Class
    Public Class dRECT3d
        Public pLL As dPT3d
        Public pUR As dPT3d
        Public Sub New(ByVal ptLowerLeft As dPT3d, ByVal ptUpperRight As dPT3d)
            pLL = ptLowerLeft
            pUR = ptUpperRight
        End Sub
    End Class

    Private Function sNum(ByVal dValue As Double) As String
        Return dValue.ToString("0.000", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function sPT(ByVal pt As dPT3d, ByVal bWithZ As Boolean) As String
        If bWithZ Then Return sNum(pt.X) & " " & sNum(pt.Y) & " " & sNum(pt.Z)
        Return sNum(pt.X) & " " & sNum(pt.Y)
    End Function

    ' the text between the first "(" and the last ")" with all inner brackets dropped
    Private Function sWKTcoords(ByVal sWKT As String) As String
        Dim iStart As Integer
        Dim iEnd As Integer
        If sWKT Is Nothing Then Return ""
        iStart = sWKT.IndexOf("(")
        iEnd = sWKT.LastIndexOf(")")
        If iStart < 0 Then Return ""
        If iEnd < iStart Then iEnd = sWKT.Length
        Return sWKT.Substring(iStart + 1, iEnd - iStart - 1).Replace("(", "").Replace(")", "")
    End Function

    ' "x y" or "x y z" (missing or bad numbers are 0)
    Private Function ParsePT(ByVal sCoords As String) As dPT3d
        Dim sParts() As String
        Dim pt As New dPT3d(0, 0, 0)
        sParts = sCoords.Trim.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        If sParts.Length > 0 Then pt.X = pelritoUtils.ToDouble(sParts(0))
        If sParts.Length > 1 Then pt.Y = pelritoUtils.ToDouble(sParts(1))
        If sParts.Length > 2 Then pt.Z = pelritoUtils.ToDouble(sParts(2))
        Return pt
    End Function

    ''' <summary>
    ''' The (first) point of a WKT geometry: "POINT(1 2)" gives (1,2,0), "POINT(1 2 3)" gives
    ''' (1,2,3). Text without coordinates gives (0,0,0).
    ''' </summary>
    Public Function WKTtoPT(ByVal sWKT As String) As dPT3d
        Return ParsePT(sWKTcoords(sWKT).Split(","c)(0))
    End Function

    ''' <summary>
    ''' Clears pts and fills it with every vertex of the WKT (all rings of a polygon, in order).
    ''' Returns the number of points.
    ''' </summary>
    Public Function WKTtoPTS(ByVal sWKT As String, ByVal pts As List(Of dPT3d)) As Integer
        Dim sCoords As String
        pts.Clear()
        sCoords = sWKTcoords(sWKT)
        For Each sVertex As String In sCoords.Split(","c)
            If sVertex.Trim <> "" Then pts.Add(ParsePT(sVertex))
        Next
        Return pts.Count
    End Function

    Public Function PTtoWKT(ByVal pt As dPT3d) As String
        Return "POINT(" & sPT(pt, pt.Z <> 0) & ")"
    End Function

    ''' <summary>
    ''' LINESTRING(...) for an open line; POLYGON(...) for a closed one, where the first point is
    ''' repeated at the end unless the list already ends on it.
    ''' </summary>
    Public Function PolyLinetoWKT(ByVal pts As List(Of dPT3d), ByVal bClosed As Boolean) As String
        Dim sb As New System.Text.StringBuilder
        Dim bWithZ As Boolean = False
        If pts Is Nothing Then Return ""
        If pts.Count = 0 Then Return ""
        For Each pt As dPT3d In pts
            If pt.Z <> 0 Then bWithZ = True
        Next
        sb.Append(IIf(bClosed, "POLYGON(", "LINESTRING("))
        For i As Integer = 0 To pts.Count - 1
            If i > 0 Then sb.Append(",")
            sb.Append(sPT(pts(i), bWithZ))
        Next
        If bClosed And pts.Count > 1 Then
            If pts(0).X <> pts(pts.Count - 1).X Or pts(0).Y <> pts(pts.Count - 1).Y Then sb.Append("," & sPT(pts(0), bWithZ))
        End If
        sb.Append(")")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The area centroid of a polygon's vertices (Z of the first point). A polygon with no area
    ''' gives the mean of its vertices.
    ''' </summary>
    Public Function PolyCentre(ByVal pts As List(Of dPT3d)) As dPT3d
        Dim dArea As Double = 0
        Dim dCX As Double = 0
        Dim dCY As Double = 0
        Dim dCross As Double
        Dim p1 As dPT3d
        Dim p2 As dPT3d
        Dim dX0 As Double
        Dim dY0 As Double
        If pts Is Nothing Then Return New dPT3d(0, 0, 0)
        If pts.Count = 0 Then Return New dPT3d(0, 0, 0)
        ' relative to the first point to keep precision with large eastings/northings
        dX0 = pts(0).X
        dY0 = pts(0).Y
        For i As Integer = 0 To pts.Count - 1
            p1 = pts(i)
            p2 = pts((i + 1) Mod pts.Count)
            dCross = (p1.X - dX0) * (p2.Y - dY0) - (p2.X - dX0) * (p1.Y - dY0)
            dArea += dCross
            dCX += ((p1.X - dX0) + (p2.X - dX0)) * dCross
            dCY += ((p1.Y - dY0) + (p2.Y - dY0)) * dCross
        Next
        If Math.Abs(dArea) < 0.000000001 Then
            dCX = 0
            dCY = 0
            For Each pt As dPT3d In pts
                dCX += pt.X
                dCY += pt.Y
            Next
            Return New dPT3d(dCX / pts.Count, dCY / pts.Count, pts(0).Z)
        End If
        Return New dPT3d(dX0 + dCX / (3 * dArea), dY0 + dCY / (3 * dArea), pts(0).Z)
    End Function

    ''' <summary>
    ''' Drops the third coordinate of every vertex: "POINT(1 2 3)" gives "POINT(1 2)",
    ''' "LINESTRING(1 2 3,4 5 6)" gives "LINESTRING(1 2,4 5)". Brackets and the type name stay.
    ''' </summary>
    Public Function To2D(ByVal sWKT As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim sVertex As String = ""
        If sWKT Is Nothing Then Return ""
        For Each c As Char In sWKT
            If c = "(" Or c = ")" Or c = "," Then
                sb.Append(Vertex2D(sVertex) & c)
                sVertex = ""
            Else
                sVertex = sVertex & c
            End If
        Next
        sb.Append(sVertex)
        Return sb.ToString
    End Function

    ' "x y z" gives "x y" (its leading space kept); any other text stays as it is
    Private Function Vertex2D(ByVal sVertex As String) As String
        Dim sParts() As String
        sParts = sVertex.Trim.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        If sParts.Length <> 3 Then Return sVertex
        If Not (IsNumeric(sParts(0)) And IsNumeric(sParts(1)) And IsNumeric(sParts(2))) Then Return sVertex
        Return sVertex.Substring(0, sVertex.Length - sVertex.TrimStart.Length) & sParts(0) & " " & sParts(1)
    End Function

    ''' <summary>Radians to degrees.</summary>
    Public Function asDegs(ByVal dRadians As Double) As Double
        Return dRadians * 180.0 / Math.PI
    End Function
End Module
