''' <summary>
''' fenveNia.DesktopCoordSysConverter through pelrito.UKCoordSys: OSTN (TRN grid), Irish grids, failures.
''' Expected grid values: ETRS89 -> TM from PROJ (cs2cs), plus the grid's constant shifts.
''' </summary>
Public Class CoordSysTests

    ' OSTN15 test point TP01 (St Mary's, Scilly): ETRS89 lat/lng/h and its shifts (east, north, geoid height).
    Private Const LAT As Double = 49.92226394, LNG As Double = -6.29977752

    Private Shared Sub Near(dExpected As Double, dActual As Double, dTol As Double)
        Assert.InRange(dActual, dExpected - dTol, dExpected + dTol)
    End Sub

    ''' <summary>Points GetMyDaldarixFolder at sHome (Redirect.txt beside the test assembly) while fn runs.</summary>
    Private Shared Sub WithDaldarixFolder(sHome As String, fn As Action)
        Dim sRedirect As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Redirect.txt")
        File.WriteAllText(sRedirect, sHome)
        Try
            fn()
        Finally
            File.Delete(sRedirect)
        End Try
    End Sub

    ''' <summary>A TRN the way frmExtras "Build OSTN compressed" writes one: a header record, then 13 rows of the grid.</summary>
    Private Shared Sub WriteTRN(sHome As String)
        Directory.CreateDirectory(Path.Combine(sHome, "Resources"))
        Using w As New BinaryWriter(File.Open(Path.Combine(sHome, "Resources", "OSTN02.TRN"), FileMode.Create))
            w.Write(0S) : w.Write(0S) : w.Write(0S)
            For i As Integer = 1 To 701 * 13
                w.Write(CShort((92.146 - 100) * 1000)) : w.Write(CShort((-81.196 + 60) * 1000)) : w.Write(CShort((53.481 - 50) * 1000))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub OSTNConvertsBothWaysThroughTheTRNGrid()
        Dim sHome As String = NewFolder("coordsys")
        WriteTRN(sHome)
        WithDaldarixFolder(sHome,
            Sub()
                Dim c As New fenveNia.DesktopCoordSysConverter("Integrated UK OSTN")
                Dim e As Double, n As Double, z As Double, la As Double, lo As Double, h As Double
                Assert.True(c.LatLngAlttoENZ(LAT, LNG, 100, e, n, z))
                Near(91492.147, e, 0.002)
                Near(11318.803, n, 0.002)
                Near(46.519, z, 0.002)
                Assert.True(c.ENZtoLatLngAlt(e, n, z, la, lo, h))
                Near(LAT, la, 0.0000001)
                Near(LNG, lo, 0.0000001)
                Near(100.0, h, 0.002)
            End Sub)
    End Sub

    <Fact>
    Public Sub IrishGridsNeedNoTRN()
        WithDaldarixFolder(NewFolder("coordsys"),
            Sub()
                For Each t In {Tuple.Create("Integrated ITM", 715845.936, 734720.331), Tuple.Create("Integrated TM75", 315919.995, 234694.102)}
                    Dim c As New fenveNia.DesktopCoordSysConverter(t.Item1)
                    Dim e As Double, n As Double, z As Double, la As Double, lo As Double, h As Double
                    Assert.True(c.LatLngAlttoENZ(53.35, -6.26, 10, e, n, z))
                    Near(t.Item2, e, 0.005)
                    Near(t.Item3, n, 0.005)
                    Assert.Equal(10.0, z)
                    c.ENZtoLatLngAlt(e, n, z, la, lo, h)
                    Near(53.35, la, 0.0000001)
                    Near(-6.26, lo, 0.0000001)
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub MissingTRNOrPointOffTheGridGivesFalseAndZeros()
        Dim sHome As String = NewFolder("coordsys")
        Dim e As Double = 1, n As Double = 1, z As Double = 1
        WithDaldarixFolder(sHome, Sub() Assert.False(New fenveNia.DesktopCoordSysConverter("Integrated UK OSTN").LatLngAlttoENZ(LAT, LNG, 100, e, n, z)))
        Assert.Equal({0.0, 0.0, 0.0}, {e, n, z})
        ' With the grid, a point north of its 13 rows has no shifts.
        WriteTRN(sHome)
        e = 1
        WithDaldarixFolder(sHome, Sub() Assert.False(New fenveNia.DesktopCoordSysConverter("Integrated UK OSTN").LatLngAlttoENZ(52.0, -1.0, 100, e, n, z)))
        Assert.Equal(0.0, e)
    End Sub

End Class
