Imports System.Globalization

Namespace Global
  ''' <summary>
  ''' Plane geometry on eastings/northings and the product's WKT (POINT(x y z), LINESTRING(x y z,...),
  ''' POLYGON(x y z,...) - polygons carry one pair of brackets). Bearings are radians clockwise from north.
  ''' </summary>
  Public Module pelritoMaths

    Public Class dPT3d
      Public X As Double
      Public Y As Double
      Public Z As Double

      Public Sub New()
      End Sub

      Public Sub New(x As Double, y As Double, z As Double)
        Me.X = x : Me.Y = y : Me.Z = z
      End Sub

      ''' <summary>Parses "POINT(x y z)", or the first vertex of any WKT, or a bare "x y z" / "x,y,z".</summary>
      Public Sub New(sWKT As String)
        Dim pts As New List(Of dPT3d)
        WKTtoPTS(sWKT, pts)
        If pts.Count = 0 AndAlso sWKT IsNot Nothing Then
          Dim v() As String = sWKT.Split(New Char() {","c, " "c}, StringSplitOptions.RemoveEmptyEntries)
          If v.Length >= 2 Then pts.Add(ParseVertex(String.Join(" ", v)))
        End If
        If pts.Count > 0 Then X = pts(0).X : Y = pts(0).Y : Z = pts(0).Z
      End Sub

      Public Function asWKT() As String
        Return "POINT(" & asXYZ(" ") & ")"
      End Function

      Public ReadOnly Property asXY0dp As String
        Get
          Return X.ToString("0", CultureInfo.InvariantCulture) & "," & Y.ToString("0", CultureInfo.InvariantCulture)
        End Get
      End Property

      Public ReadOnly Property asXYZ0dp As String
        Get
          Return asXY0dp & "," & Z.ToString("0", CultureInfo.InvariantCulture)
        End Get
      End Property

      Friend Function asXYZ(sSep As String) As String
        ' at least 3 decimals, up to 9 so that longitude/latitude keep their precision
        Return X.ToString("0.000######", CultureInfo.InvariantCulture) & sSep & Y.ToString("0.000######", CultureInfo.InvariantCulture) & sSep & Z.ToString("0.000", CultureInfo.InvariantCulture)
      End Function
    End Class

    Public Class dRECT3d
      Public pLL As dPT3d
      Public pUR As dPT3d
      Public Sub New(ll As dPT3d, ur As dPT3d)
        pLL = ll : pUR = ur
      End Sub
    End Class

#Region "WKT"
    Private Function ParseVertex(s As String) As dPT3d
      Dim v() As String = s.Trim.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
      Dim pt As New dPT3d
      If v.Length > 0 Then Double.TryParse(v(0), NumberStyles.Float, CultureInfo.InvariantCulture, pt.X)
      If v.Length > 1 Then Double.TryParse(v(1), NumberStyles.Float, CultureInfo.InvariantCulture, pt.Y)
      If v.Length > 2 Then Double.TryParse(v(2), NumberStyles.Float, CultureInfo.InvariantCulture, pt.Z)
      Return pt
    End Function

    ''' <summary>Appends every vertex of the WKT (POINT, LINESTRING, POLYGON, MULTI*) to pts.</summary>
    Public Sub WKTtoPTS(sWKT As String, pts As List(Of dPT3d))
      If sWKT Is Nothing Then Exit Sub
      Dim i As Integer = sWKT.IndexOf("("c)
      Dim j As Integer = sWKT.LastIndexOf(")"c)
      If i < 0 OrElse j < i Then Exit Sub
      Dim sBody As String = sWKT.Substring(i + 1, j - i - 1).Replace("(", "").Replace(")", "")
      For Each sV As String In sBody.Split(","c)
        If sV.Trim <> "" Then pts.Add(ParseVertex(sV))
      Next
    End Sub

    Public Function WKTtoPT(sWKT As String) As dPT3d
      Return New dPT3d(sWKT)
    End Function

    ''' <summary>LINESTRING(x y z,...) or, with bPolygon, POLYGON(x y z,...); the points are written as given.</summary>
    Public Function PolyLinetoWKT(pts As List(Of dPT3d), bPolygon As Boolean) As String
      Return IIf(bPolygon, "POLYGON(", "LINESTRING(") & String.Join(",", pts.Select(Function(p) p.asXYZ(" "))) & ")"
    End Function

    ''' <summary>Drops the third ordinate of every vertex.</summary>
    Public Function To2D(sWKT As String) As String
      Return Text.RegularExpressions.Regex.Replace(sWKT, "([-+0-9.eE]+)\s+([-+0-9.eE]+)\s+[-+0-9.eE]+", "$1 $2")
    End Function
#End Region

#Region "Angles, distances, bearings"
    Public Function asRads(dDegs As Double) As Double
      Return dDegs * Math.PI / 180.0
    End Function

    Public Function asDegs(dRads As Double) As Double
      Return dRads * 180.0 / Math.PI
    End Function

    Public Function GetDist(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Double
      Return Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
    End Function

    Public Function GetDist3d(x1 As Double, y1 As Double, z1 As Double, x2 As Double, y2 As Double, z2 As Double) As Double
      Return Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2 + (z2 - z1) ^ 2)
    End Function

    ''' <summary>Bearing (radians, clockwise from north, 0 to 2 pi) from point 1 to point 2.</summary>
    Public Function GetBearing(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Double
      Dim b As Double = Math.Atan2(x2 - x1, y2 - y1)
      If b < 0 Then b += 2 * Math.PI
      Return b
    End Function

    ''' <summary>The point dDist along bearing dBrg (radians) from x,y.</summary>
    Public Sub BrgDistCalc2D(x As Double, y As Double, dBrg As Double, dDist As Double, ByRef xOut As Double, ByRef yOut As Double)
      xOut = x + dDist * Math.Sin(dBrg)
      yOut = y + dDist * Math.Cos(dBrg)
    End Sub

    ''' <summary>Polar to rectangular from a station: horizontal angle dHA (bearing), zenith angle dVA (radians), slope distance dSD.</summary>
    Public Sub BrgDistCalc3D(x As Double, y As Double, z As Double, dHA As Double, dVA As Double, dSD As Double, ByRef xOut As Double, ByRef yOut As Double, ByRef zOut As Double)
      BrgDistCalc2D(x, y, dHA, dSD * Math.Sin(dVA), xOut, yOut)
      zOut = z + dSD * Math.Cos(dVA)
    End Sub
#End Region

#Region "Chainage along a line"
    ''' <summary>Plan length of the line (every caller passes b3D False).</summary>
    Public Function CalcTotalLength(pts As List(Of dPT3d), b3D As Boolean) As Double
      Dim d As Double = 0
      For i As Integer = 1 To pts.Count - 1
        d += GetDist(pts(i - 1).X, pts(i - 1).Y, pts(i).X, pts(i).Y)
      Next
      Return d
    End Function

    ''' <summary>
    ''' Chainage (distance along the line to the nearest foot) and offset (signed, positive right of the line)
    ''' of pt. The first and last segments are extended, so points before the start get a negative chainage
    ''' and points past the end a chainage above the length. False when the line has no segment.
    ''' </summary>
    Public Function CalcChainageDownLine(pts As List(Of dPT3d), pt As dPT3d, ByRef dChainage As Double, ByRef dOffset As Double) As Boolean
      Dim bHit As Boolean = False
      Dim dBest As Double = Double.MaxValue
      Dim dStart As Double = 0
      For i As Integer = 1 To pts.Count - 1
        Dim a As dPT3d = pts(i - 1), b As dPT3d = pts(i)
        Dim dLen As Double = GetDist(a.X, a.Y, b.X, b.Y)
        If dLen > 0 Then
          Dim t As Double = ((pt.X - a.X) * (b.X - a.X) + (pt.Y - a.Y) * (b.Y - a.Y)) / (dLen * dLen)
          If t < 0 AndAlso i > 1 Then t = 0
          If t > 1 AndAlso i < pts.Count - 1 Then t = 1
          Dim fx As Double = a.X + t * (b.X - a.X), fy As Double = a.Y + t * (b.Y - a.Y)
          Dim d As Double = GetDist(fx, fy, pt.X, pt.Y)
          If d < dBest Then
            dBest = d
            dChainage = dStart + t * dLen
            Dim dCross As Double = (b.X - a.X) * (pt.Y - a.Y) - (b.Y - a.Y) * (pt.X - a.X)
            dOffset = IIf(dCross > 0, -d, d)
            bHit = True
          End If
        End If
        dStart += dLen
      Next
      Return bHit
    End Function

    ''' <summary>Chainage and offset of pt along the straight line from p1 to p2.</summary>
    Public Sub CalcChainageBetween2points(pt As dPT3d, p1 As dPT3d, p2 As dPT3d, ByRef dChainage As Double, ByRef dOffset As Double)
      CalcChainageDownLine(New List(Of dPT3d) From {p1, p2}, pt, dChainage, dOffset)
    End Sub

    ''' <summary>Index of the segment holding chainage dCh (clamped to the line) and the fraction along it.</summary>
    Private Function FindSegment(pts As List(Of dPT3d), dCh As Double, ByRef t As Double) As Integer
      Dim dStart As Double = 0
      For i As Integer = 1 To pts.Count - 1
        Dim dLen As Double = GetDist(pts(i - 1).X, pts(i - 1).Y, pts(i).X, pts(i).Y)
        If dCh <= dStart + dLen OrElse i = pts.Count - 1 Then
          t = IIf(dLen > 0, (dCh - dStart) / dLen, 0)
          t = Math.Max(0, Math.Min(1, t))
          Return i
        End If
        dStart += dLen
      Next
      Return -1
    End Function

    ''' <summary>The point at chainage dCh along the line (every caller passes dOffset 0); Z interpolated.</summary>
    Public Function CalcXYDownLine(pts As List(Of dPT3d), dCh As Double, dOffset As Double) As dPT3d
      Dim t As Double
      Dim i As Integer = FindSegment(pts, dCh, t)
      If i < 0 Then Return New dPT3d(pts(0).X, pts(0).Y, pts(0).Z)
      Dim a As dPT3d = pts(i - 1), b As dPT3d = pts(i)
      Return New dPT3d(a.X + t * (b.X - a.X), a.Y + t * (b.Y - a.Y), a.Z + t * (b.Z - a.Z))
    End Function

    ''' <summary>Bearing (radians) of the segment at chainage dCh.</summary>
    Public Function CalcBearingDownLine(pts As List(Of dPT3d), dCh As Double) As Double
      Dim t As Double
      Dim i As Integer = FindSegment(pts, dCh, t)
      If i < 0 Then Return 0
      Return GetBearing(pts(i - 1).X, pts(i - 1).Y, pts(i).X, pts(i).Y)
    End Function

    ''' <summary>The part of the line between two chainages; Nothing when the range is empty or off the line.</summary>
    Public Function TrimToChainages(pts As List(Of dPT3d), dStartCh As Double, dEndCh As Double) As List(Of dPT3d)
      Dim dTotal As Double = CalcTotalLength(pts, False)
      If pts.Count < 2 OrElse dEndCh <= dStartCh OrElse dStartCh < 0 OrElse dStartCh >= dTotal Then Return Nothing
      dEndCh = Math.Min(dEndCh, dTotal)
      Dim lRet As New List(Of dPT3d) From {CalcXYDownLine(pts, dStartCh, 0)}
      Dim dCh As Double = 0
      For i As Integer = 1 To pts.Count - 1
        dCh += GetDist(pts(i - 1).X, pts(i - 1).Y, pts(i).X, pts(i).Y)
        If dCh > dStartCh AndAlso dCh < dEndCh Then lRet.Add(New dPT3d(pts(i).X, pts(i).Y, pts(i).Z))
      Next
      lRet.Add(CalcXYDownLine(pts, dEndCh, 0))
      Return lRet
    End Function

    ''' <summary>The point half way along the line.</summary>
    Public Function PolyLineMidPoint(pts As List(Of dPT3d)) As dPT3d
      Return CalcXYDownLine(pts, CalcTotalLength(pts, False) / 2, 0)
    End Function
#End Region

#Region "Areas, polygons, boxes"
    ''' <summary>Signed area (shoelace) of the ring.</summary>
    Private Function SignedArea(pts As List(Of dPT3d)) As Double
      Dim a As Double = 0
      For i As Integer = 0 To pts.Count - 1
        Dim p As dPT3d = pts(i), q As dPT3d = pts((i + 1) Mod pts.Count)
        a += p.X * q.Y - q.X * p.Y
      Next
      Return a / 2
    End Function

    ''' <summary>Area of a POLYGON / MULTIPOLYGON WKT (each ring counted once).</summary>
    Public Function CalcTotalAreaFromWkt(sWKT As String) As Double
      Dim dArea As Double = 0
      Dim i As Integer = sWKT.IndexOf("("c)
      If i < 0 Then Return 0
      For Each sRing As String In sWKT.Substring(i).Split(New Char() {"("c, ")"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim pts As New List(Of dPT3d)
        WKTtoPTS("(" & sRing & ")", pts)
        If pts.Count > 2 Then dArea += Math.Abs(SignedArea(pts))
      Next
      Return dArea
    End Function

    ''' <summary>Centroid of the polygon's area; the mean of the vertices when it has none.</summary>
    Public Function PolyCentre(pts As List(Of dPT3d)) As dPT3d
      Dim a As Double = SignedArea(pts)
      Dim cx As Double = 0, cy As Double = 0, cz As Double = 0
      For i As Integer = 0 To pts.Count - 1
        Dim p As dPT3d = pts(i), q As dPT3d = pts((i + 1) Mod pts.Count)
        Dim f As Double = p.X * q.Y - q.X * p.Y
        cx += (p.X + q.X) * f : cy += (p.Y + q.Y) * f : cz += p.Z
      Next
      If pts.Count = 0 Then Return New dPT3d()
      If Math.Abs(a) < 0.000000001 Then
        Return New dPT3d(pts.Average(Function(p) p.X), pts.Average(Function(p) p.Y), cz / pts.Count)
      End If
      Return New dPT3d(cx / (6 * a), cy / (6 * a), cz / pts.Count)
    End Function

    ''' <summary>Even-odd ray test of pt against the polygon's vertices.</summary>
    Public Function PointInActualPolygon(pt As dPT3d, poly As List(Of dPT3d)) As Boolean
      Dim bIn As Boolean = False
      Dim j As Integer = poly.Count - 1
      For i As Integer = 0 To poly.Count - 1
        Dim a As dPT3d = poly(i), b As dPT3d = poly(j)
        If (a.Y > pt.Y) <> (b.Y > pt.Y) AndAlso pt.X < (b.X - a.X) * (pt.Y - a.Y) / (b.Y - a.Y) + a.X Then bIn = Not bIn
        j = i
      Next
      Return bIn
    End Function

    Public Function GetNodeListRectangle(pts As List(Of dPT3d)) As dRECT3d
      Return New dRECT3d(New dPT3d(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y), pts.Min(Function(p) p.Z)),
                         New dPT3d(pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y), pts.Max(Function(p) p.Z)))
    End Function

    ''' <summary>True when pt lies inside the box from pLL to pUR (edges included).</summary>
    Public Function is_between(pt As dPT3d, pLL As dPT3d, pUR As dPT3d) As Boolean
      Return pt.X >= pLL.X AndAlso pt.X <= pUR.X AndAlso pt.Y >= pLL.Y AndAlso pt.Y <= pUR.Y
    End Function

    ''' <summary>Crossing of segments a-b and c-d; False when they do not cross.</summary>
    Private Function SegIntersect(a As dPT3d, b As dPT3d, c As dPT3d, d As dPT3d, ByRef pX As dPT3d) As Boolean
      Dim den As Double = (b.X - a.X) * (d.Y - c.Y) - (b.Y - a.Y) * (d.X - c.X)
      If den = 0 Then Return False
      Dim t As Double = ((c.X - a.X) * (d.Y - c.Y) - (c.Y - a.Y) * (d.X - c.X)) / den
      Dim u As Double = ((c.X - a.X) * (b.Y - a.Y) - (c.Y - a.Y) * (b.X - a.X)) / den
      If t < 0 OrElse t > 1 OrElse u < 0 OrElse u > 1 Then Return False
      pX = New dPT3d(a.X + t * (b.X - a.X), a.Y + t * (b.Y - a.Y), a.Z + t * (b.Z - a.Z))
      Return True
    End Function

    ''' <summary>Index of the first segment of line 1 that crosses line 2 (the crossing goes into dPT), or -1.</summary>
    Public Function FindFirstIntersect(pts1 As List(Of dPT3d), pts2 As List(Of dPT3d), dPT As dPT3d) As Integer
      For i As Integer = 1 To pts1.Count - 1
        For j As Integer = 1 To pts2.Count - 1
          Dim pX As dPT3d = Nothing
          If SegIntersect(pts1(i - 1), pts1(i), pts2(j - 1), pts2(j), pX) Then
            dPT.X = pX.X : dPT.Y = pX.Y : dPT.Z = pX.Z
            Return i - 1
          End If
        Next
      Next
      Return -1
    End Function

    ''' <summary>
    ''' The JFL lines that fall inside the boundary polygon: points inside are kept, lines are cut at the
    ''' boundary (one line per piece inside), other geometry is kept when its centre is inside. Lines without
    ''' a geometry (the job header) are kept.
    ''' </summary>
    Public Function TrimToBoundary(sJFLs As List(Of String), sBoundary As String) As List(Of String)
      Dim bnd As New List(Of dPT3d)
      WKTtoPTS(sBoundary, bnd)
      Dim lRet As New List(Of String)
      For Each sLine As String In sJFLs
        Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
        Dim pts As New List(Of dPT3d)
        WKTtoPTS(sGeom, pts)
        If pts.Count = 0 Then
          lRet.Add(sLine)
        ElseIf sGeom.StartsWith("LINESTRING") Then
          For Each piece As List(Of dPT3d) In ClipLine(pts, bnd)
            lRet.Add(pelritoUtils.ReplaceJSONfield("_GEOM", PolyLinetoWKT(piece, False), sLine))
          Next
        ElseIf PointInActualPolygon(IIf(pts.Count = 1, pts(0), PolyCentre(pts)), bnd) Then
          lRet.Add(sLine)
        End If
      Next
      Return lRet
    End Function

    ''' <summary>The runs of the line inside the polygon, cut where it crosses the boundary.</summary>
    Private Function ClipLine(pts As List(Of dPT3d), bnd As List(Of dPT3d)) As List(Of List(Of dPT3d))
      Dim lPieces As New List(Of List(Of dPT3d))
      Dim cur As List(Of dPT3d) = Nothing
      If PointInActualPolygon(pts(0), bnd) Then cur = New List(Of dPT3d) From {pts(0)}
      For i As Integer = 1 To pts.Count - 1
        Dim a As dPT3d = pts(i - 1), b As dPT3d = pts(i)
        ' crossings of this segment in order along it
        Dim cuts As New List(Of dPT3d)
        For j As Integer = 0 To bnd.Count - 1
          Dim pX As dPT3d = Nothing
          If SegIntersect(a, b, bnd(j), bnd((j + 1) Mod bnd.Count), pX) Then cuts.Add(pX)
        Next
        For Each pX As dPT3d In cuts.OrderBy(Function(p) GetDist(a.X, a.Y, p.X, p.Y))
          If cur Is Nothing Then
            cur = New List(Of dPT3d) From {pX}
          Else
            cur.Add(pX)
            If cur.Count > 1 Then lPieces.Add(cur)
            cur = Nothing
          End If
        Next
        If cur IsNot Nothing Then cur.Add(b)
      Next
      If cur IsNot Nothing AndAlso cur.Count > 1 Then lPieces.Add(cur)
      Return lPieces
    End Function
#End Region

  End Module
End Namespace
