Imports System.IO

''' <summary>
''' Easting/northing/height to ETRS89 latitude/longitude/ellipsoidal height (degrees, metres) and back for
''' 1 = OSGB36 National Grid through the OSTN shift grid (TRN file), 2 = Irish Grid on TM75 (the published
''' 7-parameter Helmert from ETRS89), 3 = Irish Transverse Mercator (ETRS89 on GRS80), 4 = OSGB36 National
''' Grid through the published 7-parameter Helmert (no grid file, a few metres). Heights pass through
''' unchanged for 2, 3 and 4; for 1 the grid's geoid height gives ODN heights.
''' </summary>
Public Class UKCoordSys

  ' Transverse Mercator of one grid: ellipsoid and projection parameters; H = Helmert to ETRS89 (tx, ty, tz m,
  ' rx, ry, rz seconds, scale ppm) for a grid on another datum.
  Private Structure TMGrid
    Dim a As Double, b As Double, F0 As Double, lat0 As Double, lon0 As Double, E0 As Double, N0 As Double, H As Double()
  End Structure

  Private Const GRS80_A As Double = 6378137.0, GRS80_B As Double = 6356752.314140
  Private Shared ReadOnly NG_GRS80 As New TMGrid With {.a = GRS80_A, .b = GRS80_B, .F0 = 0.9996012717, .lat0 = 49, .lon0 = -2, .E0 = 400000, .N0 = -100000}
  Private Shared ReadOnly ITM As New TMGrid With {.a = GRS80_A, .b = GRS80_B, .F0 = 0.99982, .lat0 = 53.5, .lon0 = -8, .E0 = 600000, .N0 = 750000}
  Private Shared ReadOnly IRISH As New TMGrid With {.a = 6377340.189, .b = 6377340.189 * (1 - 1 / 299.3249646), .F0 = 1.000035, .lat0 = 53.5, .lon0 = -8, .E0 = 200000, .N0 = 250000, .H = {482.5, -130.6, 564.6, -1.042, -0.214, -0.631, 8.15}}
  Private Shared ReadOnly NG_AIRY As New TMGrid With {.a = 6377563.396, .b = 6356256.909, .F0 = 0.9996012717, .lat0 = 49, .lon0 = -2, .E0 = 400000, .N0 = -100000, .H = {446.448, -125.157, 542.06, 0.1502, 0.247, 0.8421, -20.4894}}

  ' OSTN grid: 701 x 1251 nodes at 1 km from 0,0 of ETRS89 National Grid coordinates; record n (6 bytes:
  ' east shift, north shift, geoid height as Int16 of (value + origin) x 1000) is node n - 1, record 0 is
  ' the data file's header line. A record of three zeros has no data (outside the grid's area).
  Private Const GRID_COLS As Integer = 701
  Private _iSystem As Integer = 0
  Private _g As TMGrid
  Private _grid As Short() = Nothing

  ''' <summary>Selects the system (1 OSTN, 2 TM75 Irish Grid, 3 ITM, 4 OSGB36 Helmert) and, for OSTN, loads the TRN grid.</summary>
  Public Function SetCoordSystem(iIndex As Integer, sTRNFile As String) As Boolean
    If iIndex < 1 Then Return False
    If iIndex = 1 Then
      If Not File.Exists(sTRNFile) Then Return False
      Dim bytes() As Byte = File.ReadAllBytes(sTRNFile)
      _grid = New Short(bytes.Length \ 2 - 1) {}
      Buffer.BlockCopy(bytes, 0, _grid, 0, _grid.Length * 2)
    End If
    _iSystem = iIndex
    _g = {NG_GRS80, IRISH, ITM, NG_AIRY}(iIndex - 1)
    Return True
  End Function

  Public Sub ENZToLatLngAlt(dE As Double, dN As Double, dZ As Double, ByRef dLat As Double, ByRef dLng As Double, ByRef dAlt As Double)
    Select Case _iSystem
      Case 1
        ' ETRS89 grid position: iterate the shifts, which are given at ETRS89 positions.
        Dim x As Double = dE, y As Double = dN, se As Double, sn As Double, sg As Double
        For i As Integer = 1 To 20
          GetShifts(x, y, se, sn, sg)
          Dim x1 As Double = dE - se, y1 As Double = dN - sn
          Dim bDone As Boolean = Math.Abs(x1 - x) < 0.0001 AndAlso Math.Abs(y1 - y) < 0.0001
          x = x1 : y = y1
          If bDone Then Exit For
        Next
        GetShifts(x, y, se, sn, sg)
        ToLatLng(NG_GRS80, x, y, dLat, dLng)
        dAlt = dZ + sg
      Case Else
        ToLatLng(_g, dE, dN, dLat, dLng)
        If _g.H IsNot Nothing Then Helmert(dLat, dLng, dZ, _g, True, dLat, dLng)
        dAlt = dZ
    End Select
  End Sub

  Public Sub LatLngAltToENZ(dLat As Double, dLng As Double, dAlt As Double, ByRef dE As Double, ByRef dN As Double, ByRef dZ As Double)
    Select Case _iSystem
      Case 1
        Dim x As Double, y As Double, se As Double, sn As Double, sg As Double
        ToEN(NG_GRS80, dLat, dLng, x, y)
        GetShifts(x, y, se, sn, sg)
        dE = x + se : dN = y + sn : dZ = dAlt - sg
      Case Else
        Dim lat As Double = dLat, lng As Double = dLng
        If _g.H IsNot Nothing Then Helmert(dLat, dLng, dAlt, _g, False, lat, lng)
        ToEN(_g, lat, lng, dE, dN)
        dZ = dAlt
    End Select
  End Sub

  ''' <summary>Bilinear OSTN shifts at an ETRS89 grid position; throws outside the grid's data.</summary>
  Private Sub GetShifts(x As Double, y As Double, ByRef se As Double, ByRef sn As Double, ByRef sg As Double)
    Dim ix As Integer = CInt(Math.Floor(x / 1000)), iy As Integer = CInt(Math.Floor(y / 1000))
    Dim t As Double = x / 1000 - ix, u As Double = y / 1000 - iy
    Dim w() As Double = {(1 - t) * (1 - u), t * (1 - u), t * u, (1 - t) * u}
    Dim nodes() As Integer = {iy * GRID_COLS + ix, iy * GRID_COLS + ix + 1, (iy + 1) * GRID_COLS + ix + 1, (iy + 1) * GRID_COLS + ix}
    se = 0 : sn = 0 : sg = 0
    For k As Integer = 0 To 3
      Dim r As Integer = (nodes(k) + 1) * 3
      If ix < 0 OrElse iy < 0 OrElse ix >= GRID_COLS - 1 OrElse r + 2 >= _grid.Length OrElse
         (_grid(r) = 0 AndAlso _grid(r + 1) = 0 AndAlso _grid(r + 2) = 0) Then
        Throw New ArgumentOutOfRangeException("x,y", "Outside the OSTN grid: " & x & "," & y)
      End If
      se += w(k) * (_grid(r) / 1000.0 + 100)
      sn += w(k) * (_grid(r + 1) / 1000.0 - 60)
      sg += w(k) * (_grid(r + 2) / 1000.0 + 50)
    Next
  End Sub

#Region "Transverse Mercator (Ordnance Survey formulas)"
  Private Shared Function Meridional(g As TMGrid, lat As Double) As Double
    Dim n As Double = (g.a - g.b) / (g.a + g.b)
    Dim p0 As Double = g.lat0 * Math.PI / 180
    Dim dl As Double = lat - p0, sl As Double = lat + p0
    Return g.b * g.F0 * ((1 + n + 5 / 4 * n ^ 2 + 5 / 4 * n ^ 3) * dl -
      (3 * n + 3 * n ^ 2 + 21 / 8 * n ^ 3) * Math.Sin(dl) * Math.Cos(sl) +
      (15 / 8 * n ^ 2 + 15 / 8 * n ^ 3) * Math.Sin(2 * dl) * Math.Cos(2 * sl) -
      35 / 24 * n ^ 3 * Math.Sin(3 * dl) * Math.Cos(3 * sl))
  End Function

  Private Shared Sub Radii(g As TMGrid, lat As Double, ByRef nu As Double, ByRef rho As Double, ByRef eta2 As Double)
    Dim e2 As Double = (g.a ^ 2 - g.b ^ 2) / g.a ^ 2
    Dim s2 As Double = 1 - e2 * Math.Sin(lat) ^ 2
    nu = g.a * g.F0 / Math.Sqrt(s2)
    rho = g.a * g.F0 * (1 - e2) / s2 ^ 1.5
    eta2 = nu / rho - 1
  End Sub

  ''' <summary>Latitude/longitude in degrees to easting/northing.</summary>
  Private Shared Sub ToEN(g As TMGrid, dLat As Double, dLng As Double, ByRef dE As Double, ByRef dN As Double)
    Dim lat As Double = dLat * Math.PI / 180, dl As Double = (dLng - g.lon0) * Math.PI / 180
    Dim nu As Double, rho As Double, eta2 As Double
    Radii(g, lat, nu, rho, eta2)
    Dim s As Double = Math.Sin(lat), c As Double = Math.Cos(lat), t2 As Double = Math.Tan(lat) ^ 2
    Dim I As Double = Meridional(g, lat) + g.N0
    Dim II As Double = nu / 2 * s * c
    Dim III As Double = nu / 24 * s * c ^ 3 * (5 - t2 + 9 * eta2)
    Dim IIIA As Double = nu / 720 * s * c ^ 5 * (61 - 58 * t2 + t2 ^ 2)
    Dim IV As Double = nu * c
    Dim V As Double = nu / 6 * c ^ 3 * (nu / rho - t2)
    Dim VI As Double = nu / 120 * c ^ 5 * (5 - 18 * t2 + t2 ^ 2 + 14 * eta2 - 58 * t2 * eta2)
    dN = I + II * dl ^ 2 + III * dl ^ 4 + IIIA * dl ^ 6
    dE = g.E0 + IV * dl + V * dl ^ 3 + VI * dl ^ 5
  End Sub

  ''' <summary>Easting/northing to latitude/longitude in degrees.</summary>
  Private Shared Sub ToLatLng(g As TMGrid, dE As Double, dN As Double, ByRef dLat As Double, ByRef dLng As Double)
    Dim lat As Double = (dN - g.N0) / (g.a * g.F0) + g.lat0 * Math.PI / 180
    Dim M As Double = Meridional(g, lat)
    Do While Math.Abs(dN - g.N0 - M) >= 0.00001
      lat += (dN - g.N0 - M) / (g.a * g.F0)
      M = Meridional(g, lat)
    Loop
    Dim nu As Double, rho As Double, eta2 As Double
    Radii(g, lat, nu, rho, eta2)
    Dim tn As Double = Math.Tan(lat), t2 As Double = tn ^ 2, sc As Double = 1 / Math.Cos(lat), dx As Double = dE - g.E0
    Dim VII As Double = tn / (2 * rho * nu)
    Dim VIII As Double = tn / (24 * rho * nu ^ 3) * (5 + 3 * t2 + eta2 - 9 * t2 * eta2)
    Dim IX As Double = tn / (720 * rho * nu ^ 5) * (61 + 90 * t2 + 45 * t2 ^ 2)
    Dim X As Double = sc / nu
    Dim XI As Double = sc / (6 * nu ^ 3) * (nu / rho + 2 * t2)
    Dim XII As Double = sc / (120 * nu ^ 5) * (5 + 28 * t2 + 24 * t2 ^ 2)
    Dim XIIA As Double = sc / (5040 * nu ^ 7) * (61 + 662 * t2 + 1320 * t2 ^ 2 + 720 * t2 ^ 3)
    dLat = (lat - VII * dx ^ 2 + VIII * dx ^ 4 - IX * dx ^ 6) * 180 / Math.PI
    dLng = g.lon0 + (X * dx - XI * dx ^ 3 + XII * dx ^ 5 - XIIA * dx ^ 7) * 180 / Math.PI
  End Sub
#End Region

#Region "TM75 / OSGB36 <-> ETRS89 (position-vector Helmert, published parameters)"
  Private Shared Sub ToXYZ(a As Double, b As Double, lat As Double, lng As Double, h As Double, ByRef X As Double, ByRef Y As Double, ByRef Z As Double)
    Dim e2 As Double = (a ^ 2 - b ^ 2) / a ^ 2
    Dim p As Double = lat * Math.PI / 180, l As Double = lng * Math.PI / 180
    Dim nu As Double = a / Math.Sqrt(1 - e2 * Math.Sin(p) ^ 2)
    X = (nu + h) * Math.Cos(p) * Math.Cos(l)
    Y = (nu + h) * Math.Cos(p) * Math.Sin(l)
    Z = ((1 - e2) * nu + h) * Math.Sin(p)
  End Sub

  Private Shared Sub FromXYZ(a As Double, b As Double, X As Double, Y As Double, Z As Double, ByRef lat As Double, ByRef lng As Double)
    Dim e2 As Double = (a ^ 2 - b ^ 2) / a ^ 2
    Dim p As Double = Math.Sqrt(X ^ 2 + Y ^ 2)
    Dim phi As Double = Math.Atan2(Z, p * (1 - e2)), prev As Double = 99
    Do While Math.Abs(phi - prev) > 0.000000000001
      prev = phi
      Dim nu As Double = a / Math.Sqrt(1 - e2 * Math.Sin(phi) ^ 2)
      phi = Math.Atan2(Z + e2 * nu * Math.Sin(phi), p)
    Loop
    lat = phi * 180 / Math.PI
    lng = Math.Atan2(Y, X) * 180 / Math.PI
  End Sub

  ''' <summary>The grid's datum (bToETRS) or ETRS89 lat/lng to the other datum; the height is carried through.</summary>
  Private Shared Sub Helmert(lat As Double, lng As Double, h As Double, g As TMGrid, bToETRS As Boolean, ByRef latOut As Double, ByRef lngOut As Double)
    Dim tx As Double = g.H(0), ty As Double = g.H(1), tz As Double = g.H(2)
    Dim sec As Double = Math.PI / 180 / 3600
    Dim rx As Double = g.H(3) * sec, ry As Double = g.H(4) * sec, rz As Double = g.H(5) * sec, k As Double = 1 + g.H(6) / 1000000.0
    Dim X As Double, Y As Double, Z As Double
    If bToETRS Then
      ToXYZ(g.a, g.b, lat, lng, h, X, Y, Z)
      FromXYZ(GRS80_A, GRS80_B, tx + k * (X - rz * Y + ry * Z), ty + k * (rz * X + Y - rx * Z), tz + k * (-ry * X + rx * Y + Z), latOut, lngOut)
    Else
      ToXYZ(GRS80_A, GRS80_B, lat, lng, h, X, Y, Z)
      X = (X - tx) / k : Y = (Y - ty) / k : Z = (Z - tz) / k
      FromXYZ(g.a, g.b, X + rz * Y - ry * Z, -rz * X + Y + rx * Z, ry * X - rx * Y + Z, latOut, lngOut)
    End If
  End Sub
#End Region

End Class
