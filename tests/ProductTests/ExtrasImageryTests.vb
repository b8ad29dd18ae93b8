Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports selnoNia

''' <summary>
''' frmExtras.Imagery.vb's tools: the manual WMS cache (the WMS stand-in on 127.0.0.1:8090), Potree intensity files, pano
''' road names, file splitting, the JPG resize, BraroRex merging, the ASCII and transform checks, section
''' duplication and the CountrySide fix.
''' </summary>
Public Class ExtrasImageryTests

    <Fact>
    Public Sub ManualWmsCacheFetchesEachTileOfTheAreaWithItsWorldFile()
        Dim sCache As String = NewFolder("wms_cache")
        ' WMSSERVER is changed for this test alone. The Finally restores it even if the click
        ' throws, so later tests see the original server.
        Dim sOld As String = pelritoUtils.GetConfigSetting("WMSSERVER")
        pelritoUtils.SetConfigSetting("WMSSERVER", "http://127.0.0.1:8090")
        Try
            ' The timer works the frmGenCache form while the link click is still running, filling
            ' in the folder, pressing Download and closing it.
            Using f As New frmExtras, t As New Timer With {.Interval = 20}
                f.Show()
                AddHandler t.Tick, Sub()
                                       For Each g As frmGenCache In Application.OpenForms.OfType(Of frmGenCache).ToList
                                           ' Stopping first keeps later ticks from re-entering
                                           ' while the download runs or after the form is gone.
                                           t.Stop()
                                           g.Controls.Find("txtFolder", True).Single.Text = sCache
                                           CType(g.Controls.Find("btnDownload", True).Single, Button).PerformClick()
                                           g.Close()
                                       Next
                                   End Sub
                t.Start()
                ' OnLinkClicked is protected, so reflection raises the LinkClicked event as a real
                ' click would.
                GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f.Controls.Find("lnkManualWMS", True).Single, {New LinkLabelLinkClickedEventArgs(Nothing)})
            End Using
        Finally
            pelritoUtils.SetConfigSetting("WMSSERVER", sOld)
        End Try

        ' Four tiles, named by lower-left easting and northing, cover 100000–101000 by
        ' 200000–201000 in 500 m steps.
        Assert.Equal({"100000_200000.jpg", "100000_200500.jpg", "100500_200000.jpg", "100500_200500.jpg"},
                     Directory.GetFiles(sCache, "*.jpg").Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s))
        ' A 1000-pixel tile at 0.5 m spans 500 m. Its world file gives pixel size 0.5, no
        ' rotation, −0.5 for north-up rows, and a top-left pixel centre of 100500 + 0.25 and
        ' 200500 + 500 − 0.25 = 200999.75.
        Assert.Equal({"0.5", "0", "0", "-0.5", "100500.25", "200999.75"}, File.ReadAllLines(Path.Combine(sCache, "100500_200500.jgw")))
        Using b As New Bitmap(Path.Combine(sCache, "100000_200000.jpg"))
            Assert.Equal(New Size(1000, 1000), b.Size)
        End Using
    End Sub

    <Fact>
    Public Sub IntensityFilesFollowEachIndexPage()
        Dim sRoot As String = NewFolder("potree")
        For Each sDir In {"a", "b", Path.Combine("c", "d"), Path.Combine("libs", "e")}
            Directory.CreateDirectory(Path.Combine(sRoot, sDir))
        Next
        ' a's page sets the maximum to 25000, which is written to its maxIntensity.txt. c/d's page
        ' names setIntensityMax with no number, yet gets 25000 too.
        File.WriteAllText(Path.Combine(sRoot, "a", "index.html"), "viewer.setIntensityMax(25000);")
        ' b's page sets no maximum, so its stale maxIntensity.txt is removed. The 2 and 1 in the
        ' message agree with two files written and one removed.
        File.WriteAllText(Path.Combine(sRoot, "b", "index.html"), "viewer.start();")
        File.WriteAllText(Path.Combine(sRoot, "b", "maxIntensity.txt"), "1")
        File.WriteAllText(Path.Combine(sRoot, "c", "d", "index.html"), "setIntensityMax")
        ' a page below a libs folder is left alone
        File.WriteAllText(Path.Combine(sRoot, "libs", "e", "index.html"), "viewer.start();")
        File.WriteAllText(Path.Combine(sRoot, "libs", "e", "maxIntensity.txt"), "1")

        Assert.Equal({"Done 2v1"}, ClickExtras("LinkLabel6", sRoot))

        Assert.Equal("25000", File.ReadAllText(Path.Combine(sRoot, "a", "maxIntensity.txt")))
        Assert.Equal("25000", File.ReadAllText(Path.Combine(sRoot, "c", "d", "maxIntensity.txt")))
        Assert.False(File.Exists(Path.Combine(sRoot, "b", "maxIntensity.txt")))
        Assert.Equal("1", File.ReadAllText(Path.Combine(sRoot, "libs", "e", "maxIntensity.txt")))
    End Sub

    <Fact>
    Public Sub PanoRoadNamesComeFromTheNearestRoad()
        Dim sRoot As String = NewFolder("panos")
        Directory.CreateDirectory(Path.Combine(sRoot, "co", "Panos"))
        Directory.CreateDirectory(Path.Combine(sRoot, "co", "Source"))
        File.WriteAllLines(Path.Combine(sRoot, "co", "Source", "roads.JFL"), {
            "{_FOID:""R1"",_CLASS:""Road"",_GEOM:""LINESTRING(0 0,100 0)"",WARD:""W1"",ROAD_NAME:""High St"",USRN:""11"",CLOUDID:""5""},",
            "{_FOID:""R2"",_CLASS:""Road"",_GEOM:""LINESTRING(0 50,100 50)"",WARD:""W2"",ROAD_NAME:""Low Rd"",USRN:""22""},"})
        ' P1 is 5 from R1 and 45 from R2, P2 the reverse, and P3 lies hundreds of metres from
        ' both.
        File.WriteAllLines(Path.Combine(sRoot, "co", "Panos", "p.JFL"), {"{Name:""panos""}", "{_FOID:""P1"",_CLASS:""Pano"",_GEOM:""POINT(50 5 0)""},",
            "{_FOID:""P2"",_CLASS:""Pano"",_GEOM:""POINT(50 45 0)""},", "{_FOID:""P3"",_CLASS:""Pano"",_GEOM:""POINT(500 500 0)""},"})

        ' The last answer names the road fields, in order, that fill MXWard, MXRoadName, MXUSRN
        ' and CloudID.
        Assert.Equal({"Done"}, ClickExtras("LinkLabel8", "co", sRoot, "p.JFL", "roads.JFL", "WARD,ROAD_NAME,USRN,CLOUDID"))

        Dim sOut As String() = File.ReadAllLines(Path.Combine(sRoot, "co", "Panos", "PanoramaPlus.JFL"))
        Assert.Equal(4, sOut.Length)
        Assert.Equal({"W1", "High St", "11", "5"}, {"MXWard", "MXRoadName", "MXUSRN", "CloudID"}.Select(Function(k) F(k, sOut(1))))
        ' R2 has no CLOUDID, so CloudID reads -1 rather than empty.
        Assert.Equal({"W2", "Low Rd", "22", "-1"}, {"MXWard", "MXRoadName", "MXUSRN", "CloudID"}.Select(Function(k) F(k, sOut(2))))
        ' P3 is too far from every road to take a name, yet it is still written.
        Assert.Equal("", F("MXRoadName", sOut(3)))
    End Sub

    <Fact>
    Public Sub SplitLargeFilesCutsEachJflIntoNumberedParts()
        Dim sFolder As String = NewFolder("split")
        ' With parts of 2 lines, a's five lines split into 2, 2 and 1, and b's two lines fit one
        ' part.
        File.WriteAllLines(Path.Combine(sFolder, "a.JFL"), {"1", "2", "3", "4", "5"})
        File.WriteAllLines(Path.Combine(sFolder, "b.JFL"), {"x", "y"})

        Assert.Equal({"Done)"}, ClickExtras("LinkLabel9", sFolder, "2"))

        ' The source files are gone, and part numbers are padded to five digits.
        Assert.Equal({"a_00001.JFL", "a_00002.JFL", "a_00003.JFL", "b_00001.JFL"}, Directory.GetFiles(sFolder).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s))
        Assert.Equal({"1", "2"}, File.ReadAllLines(Path.Combine(sFolder, "a_00001.JFL")))
        Assert.Equal({"3", "4"}, File.ReadAllLines(Path.Combine(sFolder, "a_00002.JFL")))
        Assert.Equal({"5"}, File.ReadAllLines(Path.Combine(sFolder, "a_00003.JFL")))
        Assert.Equal({"x", "y"}, File.ReadAllLines(Path.Combine(sFolder, "b_00001.JFL")))
    End Sub

    <Fact>
    Public Sub JpgUploadHalvesOnlyPicturesOverOneMegabyte()
        Dim sFolder As String = NewFolder("jpgupload")
        Using b As New Bitmap(600, 600), s As New Bitmap(100, 80)
            ' Both are saved as BMP data under .JPG names. The 600 × 600 file is over a megabyte
            ' and the 100 × 80 one is not.
            b.Save(Path.Combine(sFolder, "big.JPG"), Imaging.ImageFormat.Bmp)
            s.Save(Path.Combine(sFolder, "small.JPG"), Imaging.ImageFormat.Bmp)
        End Using

        ClickExtras("LinkLabel11", sFolder, "co")

        Assert.Equal({"big.JPG", "small.JPG"}, Directory.GetFiles(sFolder).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s))
        Using b As New Bitmap(Path.Combine(sFolder, "big.JPG")), s As New Bitmap(Path.Combine(sFolder, "small.JPG"))
            ' The big picture is rewritten in place as a real JPEG at half size, while the small
            ' one keeps its size and name.
            Assert.Equal(New Size(300, 300), b.Size)
            Assert.True(b.RawFormat.Equals(Imaging.ImageFormat.Jpeg))
            Assert.Equal(New Size(100, 80), s.Size)
        End Using
        ClickExtras("LinkLabel11") ' a cancelled prompt stops the job
    End Sub

    <Fact>
    Public Sub BraroRexMergesConsecutiveRowsOfOneBridge()
        Dim sFolder As String = NewFolder("braro")
        Dim sCSV As String = Path.Combine(sFolder, "work.csv")
        ' header.txt replaces the CSV's own first line.
        File.WriteAllText(Path.Combine(sFolder, "header.txt"), "H1" & vbTab & "H2" & Environment.NewLine)
        Dim sRow1 As String = String.Join(vbTab, {"B1", "A", "m2", "m3", "c4", "r5", "a6", "l7", "x8", "x9", "x10", "d11"})
        ' The first two rows share bridge B1 and code A and are consecutive, so they merge. B2
        ' stands alone.
        File.WriteAllLines(sCSV, {"id" & vbTab & "x", sRow1, String.Join(vbTab, {"B1", "A", "n2", "n3", "k4", "s5", "b6", "q7", "x8", "x9", "x10", "e11"}),
                                  "B2" & vbTab & "C" & vbTab & "p2"})

        Assert.Equal({"DONE! MaxJoins 1"}, ClickExtras("LinkLabel12", sCSV))

        ' Every output row starts with its bridge id. The merged row appends the second row's
        ' columns 3–8 and 12, leaving out x8, x9 and x10, and that one join gives MaxJoins 1.
        Assert.Equal({"H1" & vbTab & "H2", "B1" & vbTab & sRow1 & vbTab & String.Join(vbTab, {"n2", "n3", "k4", "s5", "b6", "q7", "e11"}),
                      "B2" & vbTab & "B2" & vbTab & "C" & vbTab & "p2"}, File.ReadAllLines(Path.Combine(sFolder, "work-merged.CSV")))
        Assert.Empty(ClickExtras("LinkLabel12")) ' a cancelled prompt stops the job
    End Sub

    <Fact>
    Public Sub AsciiTestReportsOnlyTheStringWithAWideCharacter()
        ' A single message comes back, for the string whose memspace of 4 exceeds its length of 3.
        Assert.Equal({"String len3memspace:4"}, ClickExtras("LinkLabel13"))
    End Sub

    <Fact>
    Public Sub DuplicateSectionNumbersEachCopy()
        Using f As New frmExtras
            f.Show()
            f.Controls.Find("txtSingle", True).Single.Text = "{FieldName:""QXXX"",FieldDesc:""Question XXX""},"
            ' The answer 2 makes two copies of txtSingle, each with XXX replaced by its number and
            ' followed by a new line.
            ClickLink(f, "LinkLabel14", "2")
            Assert.Equal("{FieldName:""Q1"",FieldDesc:""Question 1""}," & Environment.NewLine & "{FieldName:""Q2"",FieldDesc:""Question 2""}," & Environment.NewLine,
                         f.Controls.Find("txtMultiple", True).Single.Text)
        End Using
    End Sub

    <Fact>
    Public Sub TransformTestScalesRotatesAndShiftsThePoint()
        ' The two inputs are 1000 apart in x. Their outputs differ by 999.3931 in x and −26.352 in
        ' y, a scale near 0.99974 and a clockwise turn near 1.51 degrees.
        For Each t In {({507531.805, 175762.412}, {7334.81, 5637.423}), ({508531.805, 175762.412}, {8334.2031, 5611.071})}
            Dim sXY As String() = ClickExtras("LinkLabel15", t.Item1(0) & "," & t.Item1(1) & ",0").Single.Split(","c)
            Assert.Equal(t.Item2(0), CDbl(sXY(0)), 3)
            Assert.Equal(t.Item2(1), CDbl(sXY(1)), 3)
        Next
    End Sub

    <Fact>
    Public Sub FixCountrySideTurnsFieldsIntoWLinesWithoutZeroHeights()
        Dim sSource As String = NewFolder("cs_src"), sTarget As String = NewFolder("cs_mod")
        ' F1 and W1 each hold one zero-height vertex. W2 holds two, leaving a single point once
        ' they go.
        File.WriteAllLines(Path.Combine(sSource, "a.JFL"), {"{Name:""cs""}",
            "{_FOID:""F1"",_CLASS:""Fields"",_EDITTED:""2024-03-01"",_GEOM:""LINESTRING(0 0 1,1 1 0,2 2 3)"",ID:"""",DATE:""""},",
            "{_FOID:""W1"",_CLASS:""W"",_GEOM:""LINESTRING(0 0 2,1 1 0,2 2 4,3 3 5)"",ID:""9""},",
            "{_FOID:""W2"",_CLASS:""W"",_GEOM:""LINESTRING(0 0 0,1 1 0,2 2 5)""},", "{_FOID:""X1"",_CLASS:""Other"",_GEOM:""POINT(1 1 1)""},"})

        Assert.Equal({"done"}, ClickExtras("LinkLabel16", sSource, sTarget))

        Dim sOut As String() = File.ReadAllLines(Path.Combine(sTarget, "a.JFL"))
        ' Header, F1 and W1 remain. W2, left with one point, and X1 of class Other are not
        ' written.
        Assert.Equal(3, sOut.Length)
        Assert.Equal("cs", F("Name", sOut(0)))
        ' F1 becomes class W, its empty ID takes the _FOID and its empty DATE takes _EDITTED. Its
        ' zero-height vertex is dropped and coordinates get three decimals.
        Assert.Equal({"F1", "W", "F1", "2024-03-01", "LINESTRING(0.000 0.000 1.000,2.000 2.000 3.000)"}, {"_FOID", "_CLASS", "ID", "DATE", "_GEOM"}.Select(Function(k) F(k, sOut(1))))
        ' W1 keeps its own ID 9 and loses only its zero-height vertex.
        Assert.Equal({"W1", "9", "LINESTRING(0.000 0.000 2.000,2.000 2.000 4.000,3.000 3.000 5.000)"}, {"_FOID", "ID", "_GEOM"}.Select(Function(k) F(k, sOut(2))))
    End Sub

End Class
