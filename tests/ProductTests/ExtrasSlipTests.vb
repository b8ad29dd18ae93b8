Imports System.Globalization

''' <summary>
''' frmExtras tools that gave wrong results, each started by its link click on records made here.
''' </summary>
Public Class ExtrasSlipTests

    ''' <summary>
    ''' The Fields polygons F1 and F2 are ten units square and ten apart. W1 lies inside F1 and W2
    ''' inside F2, and each W record carries an old ID.
    ''' </summary>
    <Fact>
    Public Sub CountrySidePolyCheckRenamesTheOldIDAndSetsTheFieldItLiesIn()
        Dim sFolder As String = NewFolder("polycheck")
        Dim sSource As String = Path.Combine(sFolder, "IISGEN.JFL")
        Dim sTarget As String = Path.Combine(sFolder, "NeedFix.JFL")
        File.WriteAllLines(sSource, {
            "{_FOID:""F1"",_CLASS:""Fields"",_GEOM:""POLYGON(0 0 0,10 0 0,10 10 0,0 10 0,0 0 0)""},",
            "{_FOID:""F2"",_CLASS:""Fields"",_GEOM:""POLYGON(20 0 0,30 0 0,30 10 0,20 10 0,20 0 0)""},",
            "{_FOID:""W1"",_CLASS:""W"",_GEOM:""POLYGON(1 1 0,3 1 0,3 3 0,1 3 0)"",ID:""OLD1""},",
            "{_FOID:""W2"",_CLASS:""W"",_GEOM:""POLYGON(21 1 0,23 1 0,23 3 0,21 3 0)"",ID:""OLD2""},"})

        ' The answers are the source file and the target, which the tool creates.
        ClickExtras("LinkLabel17", sSource, sTarget)

        Dim sLines() As String = File.ReadAllLines(sTarget)
        ' Only the W records reach the target; the Fields polygons are used for lookup and are not
        ' written.
        Assert.Equal({"W1", "W2"}, sLines.Select(Function(s) F("_FOID", s)))
        Assert.Equal({"OLD1", "OLD2"}, sLines.Select(Function(s) F("OLDID", s)))
        ' Each W record's former ID moves to OLDID, and ID takes the _FOID of the field polygon
        ' around it.
        Assert.Equal({"F1", "F2"}, sLines.Select(Function(s) F("ID", s)))
    End Sub

    <Fact>
    Public Sub T4DFixAddsTheMissingFace2InGon()
        ' Three face-1 observations go in and five lines come out. P1 and P2 each gain a face-2
        ' line straight after them, while P3 gains none.
        Dim sFolder As String = NewFolder("t4d")
        ' Name, unit, week, -, seconds, -, face, distance, -, -, HA, -, VA, -, ..., E, N, Z (fields 0 to 21).
        File.WriteAllLines(Path.Combine(sFolder, "a.gka"), {
            "P1,U1,2100,,3600,,1,10.000,,,100.0000,,95.0000,,,,,,,1000,2000,50",
            "P2,U2,2100,,3700,,1,12.000,,,350.1234,,98.5000,,,,,,,1010,2010,51",
            "P3,U3,2100,,3800,,1,14.000,,,20.0000,,99.0000,,,,,,,1020,2020,52"})

        ' The answer is the folder; the fixed copy keeps the file name inside a fixed subfolder.
        ClickExtras("LinkLabel31", sFolder)

        Dim sLines() As String = File.ReadAllLines(Path.Combine(sFolder, "fixed", "a.gka"))
        Assert.Equal(5, sLines.Length)
        ' Face 2 in gon: HA 100 plus 200 gives 300, and VA 400 minus 95 gives 305. The face
        ' becomes 2 and the rest of the line is copied.
        Assert.Equal("P1,U1,2100,,3600,,2,10.000,,,300.0000,,305.0000,,,,,,,1000,2000,50", sLines(1))
        ' HA 350.1234 plus 200 is 550.1234, which wraps past 400 to 150.1234. VA 400 minus 98.5
        ' gives 301.5.
        Assert.Equal("P2,U2,2100,,3700,,2,12.000,,,150.1234,,301.5000,,,,,,,1010,2010,51", sLines(3))
    End Sub

    <Fact>
    Public Sub PriberenCSVKeepsTheRowsAfterABlankRow()
        ' The folder's name, Culverts, becomes the class and asset type of every row, and the
        ' file's name, Area1, becomes the area name.
        Dim sFolder As String = Path.Combine(NewFolder("priberen"), "Culverts")
        Directory.CreateDirectory(sFolder)
        ' The ,, row sits between C1 and C2, and the last row is a totals line.
        File.WriteAllLines(Path.Combine(sFolder, "Area1.CSV"), {
            "Asset No., X Co-Ordinate, Y Co-Ordinate",
            "C1,100,200",
            ",,",
            "C2,110,210",
            "C3,120,220",
            ",Total number of assets: 3,"})

        ClickExtras("LinkLabel33", sFolder)

        Dim sLines() As String = File.ReadAllLines(Path.Combine(sFolder, "fixed", "Area1.CSV"))
        ' Asset No., X Co-Ordinate and Y Co-Ordinate come out as Asset_No, X and Y after the
        ' generated columns. C2 and C3, after the blank row, are kept, and the totals line gives
        ' no row.
        Assert.Equal("_FOID,_CLASS,AreaName,AssetID,AssetType,Asset_No,X,Y", sLines(0))
        ' Each row gets its generated ID twice (_FOID and AssetID) before the class, area and asset type.
        Assert.Equal({"Culverts,Area1,Culverts,C1,100,200", "Culverts,Area1,Culverts,C2,110,210", "Culverts,Area1,Culverts,C3,120,220"},
                     sLines.Skip(1).Select(Function(s) String.Join(",", s.Split(","c).Where(Function(x) Not x.StartsWith("NI-Culverts-")))))
    End Sub

    <Fact>
    Public Sub ETRF89RedoRewritesOnlyTheBrokenRecords()
        Dim sFolder As String = NewFolder("etrf89")
        Dim sJFL As String = Path.Combine(sFolder, "JFL report.JFL")
        ' B1 holds its easting in both ETRF89 fields. B2 carries jobname coodfix. OK holds
        ' latitude and longitude values and has no such jobname.
        File.WriteAllLines(sJFL, {
            "{Name:""JFL report""},",
            "{_FOID:""B1"",_CLASS:""Pole"",_GEOM:""POINT(523381.816 273427.061 50)"",X_ETRF89:""523381.816"",Y_ETRF89:""523381.816""},",
            "{_FOID:""OK"",_CLASS:""Pole"",_GEOM:""POINT(523500 273500 50)"",X_ETRF89:""52.326"",Y_ETRF89:""-0.231""},",
            "{_FOID:""B2"",_CLASS:""Pole"",_GEOM:""POINT(530000 280000 50)"",X_ETRF89:""52.1"",Y_ETRF89:""-0.2"",jobname:""coodfix""},"})

        ClickExtras("LinkLabel45", sJFL)

        ' Only B1 and B2 are written to Redone.JFL, recomputed from the easting and northing in
        ' their _GEOM; OK is left out.
        Dim sLines() As String = File.ReadAllLines(Path.Combine(sFolder, "Redone.JFL"))
        Assert.Equal({"B1", "B2"}, sLines.Select(Function(s) F("_FOID", s)))
        ' The latitude goes to X_ETRF89, the longitude to Y_ETRF89 (the tool's own order); values as proj's
        ' cs2cs EPSG:27700 to EPSG:4326 gives them.
        Assert.Equal(52.345046, CDbl(F("X_ETRF89", sLines(0))), 5)
        ' The precision argument 5 asks for agreement to five decimal places.
        Assert.Equal(-0.190198, CDbl(F("Y_ETRF89", sLines(0))), 5)
        Assert.Equal(52.402578, CDbl(F("X_ETRF89", sLines(1))), 5)
        Assert.Equal(-0.090555, CDbl(F("Y_ETRF89", sLines(1))), 5)
    End Sub

    <Fact>
    Public Sub UpdateFormGloballyReplacesEachFoundForm()
        Dim sFolder As String = NewFolder("formglobal")
        ' The gold form is version 2. Both copies under Webdata are version 1; one sits a folder
        ' down and the other inside a nested Forms folder.
        Dim sForm As String = Path.Combine(sFolder, "Gold", "OnSiteDay1.JSN")
        Dim sRoot As String = Path.Combine(sFolder, "Webdata")
        Dim sCopies() As String = {Path.Combine(sRoot, "A", "OnSiteDay1.JSN"), Path.Combine(sRoot, "B", "Forms", "OnSiteDay1.JSN")}
        Directory.CreateDirectory(Path.GetDirectoryName(sForm))
        File.WriteAllText(sForm, "{Name:""OnSiteDay1"",Version:""2""}")
        For Each s As String In sCopies
            Directory.CreateDirectory(Path.GetDirectoryName(s))
            File.WriteAllText(s, "{Name:""OnSiteDay1"",Version:""1""}")
        Next

        ' The answers are the gold form, the root to search and two confirmations.
        Dim lstMessages As List(Of String) = ClickExtras("LinkLabel54", sForm, sRoot, "Yes", "Yes")

        ' Two messages come back for the two copies found.
        Assert.Equal(2, lstMessages.Count)
        For Each s As String In sCopies
            ' Each copy now carries the gold form's version, whatever its depth under the root.
            Assert.Equal("2", F("Version", File.ReadAllText(s)))
        Next
    End Sub

    <Fact>
    Public Sub RemovePossibleDuplicatesConvertsOnlyRecordsWithAGeometry()
        Dim sFolder As String = NewFolder("duplicates")
        Dim sJFL As String = Path.Combine(sFolder, "ToLoad.JFL")
        Dim sHeader As String = "{Name:""ToLoad"",Company:""Ralvozo""},"
        ' G1 and G2 sit 0.00002 degrees of longitude and 0.00001 of latitude apart, while G3 is
        ' about 0.1 degrees from both.
        File.WriteAllLines(sJFL, {
            sHeader,
            "{_FOID:""G1"",_CLASS:""gullyplus_1"",_GEOM:""POINT(-1.5 54.9 0)"",capturedat:""2022-01-01""},",
            "{_FOID:""G2"",_CLASS:""gullyplus_1"",_GEOM:""POINT(-1.50002 54.90001 0)"",capturedat:""2022-02-01""},",
            "{_FOID:""G3"",_CLASS:""gullyplus_1"",_GEOM:""POINT(-1.6 54.95 0)"",capturedat:""2022-03-01""},"})

        ' The answers are the source file, the class to check and the field holding the capture
        ' date.
        ClickExtras("LinkLabel55", sJFL, "gullyplus_1", "capturedat")

        Dim sSource() As String = File.ReadAllLines(sJFL)
        ' The header line has no geometry and stays as written.
        Assert.Equal(sHeader, sSource(0))
        ' The records are rewritten in place, and longitudes near -1.5 become eastings between
        ' 400000 and 500000.
        Assert.All(sSource.Skip(1), Sub(s) Assert.InRange(New pelritoMaths.dPT3d(F("_GEOM", s)).X, 400000, 500000))
        Dim sClean() As String = File.ReadAllLines(Path.Combine(sFolder, "ToLoad-Clean.JFL"))
        ' G2, the later-captured record of the close pair, goes to the discarded file, and G1 and
        ' G3 go to the clean one.
        Assert.Equal({"G1", "G3"}, sClean.Select(Function(s) F("_FOID", s)))
        Assert.Equal("G2", F("_FOID", File.ReadAllLines(Path.Combine(sFolder, "ToLoad-Discarded.JFL")).Single))
    End Sub

    <Fact>
    Public Sub PrepareTreeZoneJFLGivesFebruaryZonesANextInspectionDate()
        Dim sFolder As String = NewFolder("treezone")
        Dim sZones As String = Path.Combine(sFolder, "Zones.JFL")
        Dim sUpload As String = Path.Combine(sFolder, "ZoneUpload.JFL")
        ' survey_mon holds FEB and MAR, and each is expected to become the full month name in
        ' inspMonth.
        File.WriteAllLines(sZones, {
            "{Name:""Zones"",Company:""Old""},",
            "{_FOID:""ESRI-1"",_CLASS:""zones"",_GEOM:""POLYGON(0 0 0,10 0 0,10 10 0,0 0 0)"",tree_zone_:""Z1"",north_sout:""N"",frequency:""2"",survey_mon:""FEB""},",
            "{_FOID:""ESRI-2"",_CLASS:""zones"",_GEOM:""POLYGON(20 0 0,30 0 0,30 10 0,20 0 0)"",tree_zone_:""Z2"",north_sout:""S"",frequency:""3"",survey_mon:""MAR""},"})

        ' The answers are the company name, the zones file and the upload file to write.
        ClickExtras("LinkLabel69", "NorthvaleDC", sZones, sUpload)

        Dim sLines() As String = File.ReadAllLines(sUpload)
        Assert.Equal({"February", "March"}, sLines.Skip(1).Select(Function(s) F("inspMonth", s)))
        For i As Integer = 1 To 2
            ' InvariantCulture lets the English month names parse on any machine.
            Dim dNext As Date = Date.ParseExact(F("NextInspection", sLines(i)), "d-MMMM-yyyy", CultureInfo.InvariantCulture)
            Assert.Equal(i + 1, dNext.Month)
            ' NextInspection falls in the survey month: this year, or next year if that month has
            ' already passed. So in April, February gives next year's date, while in February
            ' itself it gives this year's.
            Assert.Equal(If(dNext.Month < Date.Now.Month, Date.Now.Year + 1, Date.Now.Year), dNext.Year)
        Next
    End Sub

End Class
