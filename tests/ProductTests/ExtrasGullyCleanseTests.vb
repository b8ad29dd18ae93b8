''' <summary>The frmExtras tools of frmExtras.GullyCleanse.vb, each through its link click on files the test writes.</summary>
Public Class ExtrasGullyCleanseTests

    <Fact>
    Public Sub LinkLabel52_TabFile_OneAddJsonAttributeScriptPerFoid()
        Dim sDir As String = NewFolder("x52")
        ' The header row names the FOID column and the attribute. Each data row must yield one
        ' replay script named after its FOID.
        File.WriteAllLines(sDir & "/restore.txt", {"foid" & vbTab & "Colour", "F1" & vbTab & "Red", "F2" & vbTab & "Blue"})
        ' The third argument is the company name, which is written into each script's Parameters.
        ClickExtras("LinkLabel52", sDir & "/restore.txt", "ACME")
        Assert.Equal("{""Command"":""Reflection.Commands.AddJsonAttribute"",""Parameters"":[{""Company"":""ACME"",""Foid"":""F1"",""Attribute"":""Colour"",""Value"":""Red""}]}",
                     File.ReadAllText(sDir & "/Replay/AddJsonAttribute-F1.djc"))
        Assert.Contains("""Foid"":""F2"",""Attribute"":""Colour"",""Value"":""Blue""", File.ReadAllText(sDir & "/Replay/AddJsonAttribute-F2.djc"))
        ' Exactly two scripts are expected, with nothing written for the header row.
        Assert.Equal(2, Directory.GetFiles(sDir & "/Replay").Length)
    End Sub

    <Fact>
    Public Sub LinkLabel53_FeatureList_OneTaskFilePerFeature()
        Dim sDir As String = NewFolder("x53")
        ' The first argument is a task template containing <FEATUREDEF>. "Signs" has no
        ' definition, so its own name fills the slot. For "Gully ...", the first word is the name
        ' and the trimmed rest is the definition. Each task goes to "Build <name>.tsk".
        ClickExtras("LinkLabel53", "K-CO | BuildBackgroundMap | /root | <FEATUREDEF>", "Signs | Gully featclass='G' AND item='1' ", sDir)
        Assert.Equal("K-CO | BuildBackgroundMap | /root | Signs", File.ReadAllText(sDir & "/Build Signs.tsk"))
        Assert.Equal("K-CO | BuildBackgroundMap | /root | featclass='G' AND item='1'", File.ReadAllText(sDir & "/Build Gully.tsk"))
        Assert.Equal(2, Directory.GetFiles(sDir).Length)
    End Sub

    <Fact>
    Public Sub LinkLabel56_OldRecords_GetTheUSPNOfTheNearestNetworkFeature()
        Dim sDir As String = NewFolder("x56")
        ' Point a is 1 unit from n1, so it takes U-1. Point b is 5 units from n2 against about
        ' 99.6 from n1. Since n2 has no USPN, its FOID n2 is expected instead. The header keeps
        ' its Name and gets an empty USPN.
        File.WriteAllLines(sDir & "/old.JFL", {"{Name:""old""},", "{_FOID:""a"",_CLASS:""Gully"",_GEOM:""POINT(5 1 0)""},", "{_FOID:""b"",_CLASS:""Gully"",_GEOM:""POINT(95 52 0)""},"})
        File.WriteAllLines(sDir & "/net.JFL", {"{_FOID:""n1"",_CLASS:""Road"",USPN:""U-1"",_GEOM:""LINESTRING(0 0 0,10 0 0)""},",
                                               "{_FOID:""n2"",_CLASS:""Road"",_GEOM:""LINESTRING(100 0 0,100 100 0)""},"})
        ClickExtras("LinkLabel56", sDir & "/old.JFL", sDir & "/net.JFL", sDir & "/final.JFL")
        Dim sLines() As String = File.ReadAllLines(sDir & "/final.JFL")
        Assert.Equal({"old", "", ""}, sLines.Select(Function(s) F("Name", s)).ToArray)
        Assert.Equal({"", "U-1", "n2"}, sLines.Select(Function(s) F("USPN", s)).ToArray)
    End Sub

    <Fact>
    Public Sub LinkLabel57_AdditionalPoints_WrittenWhereNoMasterPointIsNear()
        Dim sDir As String = NewFolder("x57")
        ' The master holds m1 at 0,0. e1 is about 7.07 away and e3 is 12 away, so the expected
        ' nearness threshold lies between those distances. e2 at 100,100 is clearly apart.
        File.WriteAllLines(sDir & "/master.JFL", {"{Name:""m""},", "{_FOID:""m1"",_CLASS:""Gully"",_GEOM:""POINT(0 0 0)""},"})
        File.WriteAllLines(sDir & "/extra.JFL", {"{Name:""e""},", "{_FOID:""e1"",_CLASS:""Gully"",_GEOM:""POINT(5 5 0)""},",
                                                 "{_FOID:""e2"",_CLASS:""Gully"",_GEOM:""POINT(100 100 0)""},", "{_FOID:""e3"",_CLASS:""Gully"",_GEOM:""POINT(12 0 0)""},"})
        ClickExtras("LinkLabel57", sDir & "/master.JFL", sDir & "/extra.JFL")
        Dim sLines() As String = File.ReadAllLines(sDir & "/master-MissingFromMaster.JFL")
        ' Only records missing from the master are written, in input order and without the header
        ' line, and each is marked isDuplicate False.
        Assert.Equal({"e2", "e3"}, sLines.Select(Function(s) F("_FOID", s)).ToArray)
        Assert.All(sLines, Sub(s) Assert.Equal("False", F("isDuplicate", s)))
    End Sub

    <Fact>
    Public Sub LinkLabel58_RandomTrees_InsideThePolygonAndApart()
        Dim sDir As String = NewFolder("x58")
        ' The polygon is passed inline as text; 6 is the number of trees to place inside its 100 x
        ' 60 area.
        ClickExtras("LinkLabel58", "POLYGON(1000 1000 0,1100 1000 0,1100 1060 0,1000 1060 0,1000 1000 0)", sDir & "/trees.JFL", "6")
        Dim sLines() As String = File.ReadAllLines(sDir & "/trees.JFL")
        Dim pts As List(Of pelritoMaths.dPT3d) = sLines.Select(Function(s) New pelritoMaths.dPT3d(F("_GEOM", s))).ToList
        Assert.Equal(6, sLines.Length)
        Assert.All(sLines, Sub(s) Assert.Equal("Tree", F("_CLASS", s)))
        Assert.Equal(6, sLines.Select(Function(s) F("_FOID", s)).Distinct.Count)
        Assert.All(pts, Sub(p) Assert.True(p.X > 1000 AndAlso p.X < 1100 AndAlso p.Y > 1000 AndAlso p.Y < 1060))
        ' Each tree must find only itself within 10 units, so every pair of trees is at least 10
        ' apart.
        Assert.All(pts, Sub(p) Assert.Equal(1, pts.Where(Function(q) pelritoMaths.GetDist(p.X, p.Y, q.X, q.Y) < 10).Count))
    End Sub

    <Fact>
    Public Sub LinkLabel59_HistoricInspections_ReportedWhenTheDumpLacksThem()
        Dim sDir As String = NewFolder("x59")
        ' G1 appears in the dump as GullyInspect with the same InspDate. G2 appears with its date
        ' held in CaptureDate. G3 appears only under class Gully. Only G3 is expected to be
        ' reported missing.
        File.WriteAllLines(sDir & "/historic.JFL", {"{foid:""G1"",InspDate:""01/02/2021""},", "{foid:""G2"",InspDate:""03/04/2021""},", "{foid:""G3"",InspDate:""05/06/2021""},"})
        File.WriteAllLines(sDir & "/dump.JFL", {"{_CLASS:""GullyInspect"",GullyID:""G1"",InspDate:""01/02/2021""},",
                                                "{_CLASS:""GullyInspect"",GullyID:""G2"",CaptureDate:""03/04/2021""},",
                                                "{_CLASS:""Gully"",GullyID:""G3"",InspDate:""05/06/2021""},"})
        ClickExtras("LinkLabel59", sDir & "/historic.JFL", sDir & "/dump.JFL", sDir & "/missing.JFL")
        Assert.Equal({"G3"}, File.ReadAllLines(sDir & "/missing.JFL").Select(Function(s) F("foid", s)).ToArray)
    End Sub

    <Fact>
    Public Sub LinkLabel60_DumpInspections_ReparentedByIdOrNearestGully()
        Dim sDir As String = NewFolder("x60")
        File.WriteAllLines(sDir & "/master.JFL", {"{Name:""m""},", "{_FOID:""Y22-G1"",_CLASS:""Gully"",_GEOM:""POINT(0 0 0)""},",
                                                  "{_FOID:""Y22-G2"",_CLASS:""Gully"",_GEOM:""POINT(500 500 0)""},"})
        ' i1's GullyID G1 matches Y22-G1 even though i1 lies at 900,900. i2 has no GullyID, so it
        ' goes to the nearest gully, Y22-G2, 5 away. i3's G9 is not in the master and i4 is not an
        ' inspection class, so both are expected to be dropped.
        File.WriteAllLines(sDir & "/dump.JFL", {
            "{_FOID:""i1"",_CLASS:""GullyInspect"",_GEOM:""POINT(900 900 0)"",GullyID:""G1"",InspDate:""2022-02-13"",InspTime:""10:30:00"",Cleaned:""Yes""},",
            "{_FOID:""i2"",_CLASS:""GullyInspections"",_GEOM:""POINT(505 500 0)"",InspectionDate:""14/02/2022"",InspectionTime:""11:00:00"",Access:""No"",Defect:""None""},",
            "{_FOID:""i3"",_CLASS:""GullyInspectPlus"",_GEOM:""POINT(300 300 0)"",GullyID:""G9""},",
            "{_FOID:""i4"",_CLASS:""Gully"",_GEOM:""POINT(0 0 0)"",GullyID:""G1""},"})
        ClickExtras("LinkLabel60", sDir & "/dump.JFL", sDir & "/master.JFL", sDir & "/reload.JFL")
        Dim sLines() As String = File.ReadAllLines(sDir & "/reload.JFL")
        Assert.Equal({"i1", "i2"}, sLines.Select(Function(s) F("_FOID", s)).ToArray)
        Assert.All(sLines, Sub(s) Assert.Equal("GullyInspections", F("_CLASS", s)))
        Assert.Equal({"Y22-G1", "Y22-G2"}, sLines.Select(Function(s) F("GullyFoid", s)).ToArray)
        ' Date and time are combined into an ISO form ending in Z. i2's 14/02/2022 is read day
        ' first.
        Assert.Equal({"2022-02-13T10:30:00Z", "2022-02-14T11:00:00Z"}, sLines.Select(Function(s) F("kcapdate", s)).ToArray)
        ' i1 has no Access but Cleaned is Yes, and Access is expected as Yes. A missing Defect is
        ' expected as Unknown.
        Assert.Equal({"Yes", "No"}, sLines.Select(Function(s) F("Access", s)).ToArray)
        Assert.Equal({"Unknown", "None"}, sLines.Select(Function(s) F("Defect", s)).ToArray)
    End Sub

End Class
