Imports selnoNia

''' <summary>The frmExtras tools of frmExtras.HLD.vb, each through its link click on files the test writes.</summary>
Public Class ExtrasHLDTests

    <Fact>
    Public Sub LinkLabel42_PortalUserReport_ListsEachCompanysUsersButField()
        ' CoC has no K-Users folder and bob's ROLE is Field, so only ann and cat are expected in
        ' the report. cat's file has no LastLogin, so its last column is empty, and its keys show
        ' they may come in any order.
        Dim sRoot As String = NewFolder("x42")
        Directory.CreateDirectory(sRoot & "/CoA/K-Users")
        Directory.CreateDirectory(sRoot & "/CoB/K-Users")
        Directory.CreateDirectory(sRoot & "/CoC")
        File.WriteAllLines(sRoot & "/CoA/K-Users/ann.txt", {"ROLE=Admin", "EMAIL=ann@a.test", "LastLogin=01/02/2026"})
        File.WriteAllLines(sRoot & "/CoA/K-Users/bob.txt", {"ROLE=Field", "EMAIL=bob@a.test"})
        File.WriteAllLines(sRoot & "/CoB/K-Users/cat.txt", {"EMAIL=cat@b.test", "ROLE=Viewer"})
        ClickExtras("LinkLabel42", sRoot)
        ' Sorting the lines before the comparison keeps the test independent of the order in which
        ' the company folders are walked.
        Assert.Equal({"CoA,ann,ann@a.test,Admin,01/02/2026", "CoB,cat,cat@b.test,Viewer,"},
                     File.ReadAllLines(sRoot & "/k-PortalUserReport.txt").OrderBy(Function(s) s).ToArray)
    End Sub

    <Fact>
    Public Sub LinkLabel43And44_ReferencedJPGs_CopiedAndMissingOnesReported()
        Dim sDir As String = NewFolder("x43"), sTarget As String = NewFolder("x43_to")
        File.WriteAllText(sDir & "/a.JPG", "A")
        File.WriteAllText(sDir & "/b.jpg", "B")
        Dim sJFL As String = sDir & "/job.JFL"
        ' a.JPG and b.jpg exist beside the job while lost.JPG and gone.jpg do not. x.png appears
        ' in neither the copy nor the report, and both letter cases of the extension are matched.
        File.WriteAllLines(sJFL, {"{Name:""job""},", "{_FOID:""1"",_CLASS:""Gully"",Photo:""a.JPG"",Sketch:""lost.JPG""},",
                                  "{_FOID:""2"",_CLASS:""Gully"",Photo:""b.jpg"",Note:""x.png""},", "{_FOID:""3"",_CLASS:""Gully"",Photo:""gone.jpg""},"})
        ClickExtras("LinkLabel43", sJFL, sTarget)
        Assert.Equal({"A", "B"}, {File.ReadAllText(sTarget & "/a.JPG"), File.ReadAllText(sTarget & "/b.jpg")})
        Assert.Equal(2, Directory.GetFiles(sTarget).Length)
        ' The message counts the referenced pictures that are absent. Report.TXT, written beside
        ' the job, lists their names in the order the job mentions them.
        Assert.Equal({"done 2missing"}, ClickExtras("LinkLabel44", sJFL))
        Assert.Equal({"lost.JPG", "gone.jpg"}, File.ReadAllLines(sDir & "/Report.TXT"))
    End Sub

    <Fact>
    Public Sub LinkLabel47_TrenchLines_JoinedWhereTheirEndsMeet()
        Dim sIn As String = NewFolder("x47"), sOut As String = NewFolder("x47_out")
        ' t2 is drawn backwards from 20 to 10.005, so its end sits 0.005 from t1's end. t3 is a
        ' different class, far from both.
        File.WriteAllLines(sIn & "/hld.JFL", {"{Name:""hld""},",
            "{_FOID:""t1"",_CLASS:""Trench3"",_GEOM:""LINESTRING(0 0 0,10 0 0)""},",
            "{_FOID:""p1"",_CLASS:""Pot"",_GEOM:""POINT(5 5 0)""},",
            "{_FOID:""t2"",_CLASS:""Trench3"",_GEOM:""LINESTRING(20 0 0,10.005 0 0)""},",
            "{_FOID:""t3"",_CLASS:""TRENCH"",_GEOM:""LINESTRING(50 50 0,60 60 0)""},"})
        ClickExtras("LinkLabel47", sIn & "/unused.jfl", sIn, sOut)
        Dim sLines() As String = File.ReadAllLines(sOut & "/hld.JFL")
        ' The header has no _FOID, and t2 is merged into t1, leaving four lines with p1 and t3
        ' unchanged.
        Assert.Equal({"", "p1", "t1", "t3"}, sLines.Select(Function(s) F("_FOID", s)).ToArray)
        Dim pts As New List(Of pelritoMaths.dPT3d)
        pelritoMaths.WKTtoPTS(F("_GEOM", sLines(2)), pts)
        ' The joined line runs 0, 10, 20: t2 is reversed onto t1's end, and the near-duplicate
        ' vertex at 10.005 is not kept.
        Assert.Equal({0.0, 10.0, 20.0}, pts.Select(Function(p) p.X).ToArray)
    End Sub

    <Fact>
    Public Sub LinkLabel48And49_Schemes_ListedOnceAndJobsRemappedThroughTheLookup()
        Dim sDir As String = NewFolder("x48")
        File.WriteAllLines(sDir & "/a.JFL", {"{Name:""a""},", "{_CLASS:""Sign"",scheme:""Old A""},", "{_CLASS:""Sign"",scheme:""Old B""},"})
        File.WriteAllLines(sDir & "/b.JFL", {"{Name:""b"",User:""u""},", "{_CLASS:""Sign"",scheme:""Old Z""},", "{_CLASS:""Sign"",scheme:""Old A""},"})
        File.WriteAllLines(sDir & "/c.JFL", {"{Name:""c""},", "{_CLASS:""Sign""},"})
        ClickExtras("LinkLabel48", sDir, sDir & "/Schemes.TXT")
        ' Old A is in both jobs but listed once, and c.JFL's Sign without a scheme adds nothing.
        Assert.Equal({"Old A", "Old B", "Old Z"}, File.ReadAllLines(sDir & "/Schemes.TXT").OrderBy(Function(s) s).ToArray)

        ' Each lookup line holds a new name, a tab and an old scheme. Old Z is absent, so b.JFL
        ' goes to Unmapped, while a.JFL, whose schemes are both listed, is remapped.
        File.WriteAllLines(sDir & "/Lookup.TXT", {"Bridge & Rd" & vbTab & "Old A", "Other" & vbTab & "Old B"})
        ClickExtras("LinkLabel49", sDir, sDir & "/Lookup.TXT")
        Assert.Equal({"a.JFL"}, Directory.GetFiles(sDir & "/Remapped").Select(Function(s) Path.GetFileName(s)).ToArray)
        Assert.Equal({"b.JFL"}, Directory.GetFiles(sDir & "/Unmapped").Select(Function(s) Path.GetFileName(s)).ToArray)
        Dim sRemapped() As String = File.ReadAllLines(sDir & "/Remapped/a.JFL")
        ' The new name becomes the job name, with & written as %26 and a suffix added. The third
        ' line's scheme field still reads Old B.
        Assert.Equal("Bridge %26 Rd-01Jan2021", F("Name", sRemapped(0)))
        Assert.Equal("Old B", F("scheme", sRemapped(2)))
    End Sub

    <Fact>
    Public Sub LinkLabel50_Bearing_FromP1ToP2InDegrees()
        ' From (100,200) to (110,190), dx = 10 and dy = −10, pointing south-east, which is 135
        ' degrees clockwise from north.
        Dim sMessages As List(Of String) = ClickExtras("LinkLabel50", "100,200", "110,190")
        Assert.Equal(135.0, CDbl(sMessages.Single), 6)
    End Sub

End Class
