''' <summary>The frmExtras tools of frmExtras.Trees.vb, each through its link click on files the test writes.</summary>
Public Class ExtrasTreesTests

    <Fact>
    Public Sub LinkLabel70_TreeRows_BecomeLocationsAndInspectionsWithTheirConditionRow()
        Dim sDir As String = NewFolder("x70")
        ' F1 and F2 are placed trees. F1b has no geometry, shares TreeNum 1 with F1 and carries
        ' its condition. S1 is a Shrub.
        File.WriteAllLines(sDir & "/trees.JFL", {"{Name:""trees""},",
            "{_FOID:""F1"",_CLASS:""Tree"",_GEOM:""POINT(1 2 0)"",Prefix:""P"",TreeNum:""1"",TreeSpecies:""Oak"",StemCnt:""2"",Height:""10"",Colour:""x""},",
            "{_FOID:""F1b"",_CLASS:""Tree"",TreeNum:""1"",Structural_Condition:""Good"",WorkPriority:""Low""},",
            "{_FOID:""F2"",_CLASS:""Tree"",_GEOM:""POINT(3 4 0)"",TreeNum:""2"",TreeSpecies:""Ash"",StemCnt:""1""},",
            "{_FOID:""S1"",_CLASS:""Shrub"",TreeNum:""1"",TreeSpecies:""Box"",StemCnt:""1""},"})
        ' The answers are the tree rows, the locations file and the inspections file.
        Assert.Equal({"done"}, ClickExtras("LinkLabel70", sDir & "/trees.JFL", sDir & "/assets.JFL", sDir & "/insp.JFL"))
        Dim sAssets() As String = File.ReadAllLines(sDir & "/assets.JFL"), sInsp() As String = File.ReadAllLines(sDir & "/insp.JFL")
        ' The header is copied. Each location leads with _CLASS TreeLocation, keeps the identity
        ' fields, drops the measurements and ends with an empty EDITTED.
        Assert.Equal({"{Name:""trees""},", "{_CLASS:""TreeLocation"",_FOID:""F1"",_GEOM:""POINT(1 2 0)"",Prefix:""P"",TreeNum:""1"",TreeSpecies:""Oak"",EDITTED:""""},"}, sAssets.Take(2))
        ' Only F1 and F2 become locations.
        Assert.Equal({"", "F1", "F2"}, sAssets.Select(Function(s) F("_FOID", s)))
        Assert.Equal({"", "F1-Ins1", "F2-Ins1"}, sInsp.Select(Function(s) F("_FOID", s)))
        ' F1's inspection takes StemCnt 2 and Height 10 from F1. It takes WorkPriority and
        ' Structural_Condition, renamed StructuralCondition, from F1b. Colour is not carried over.
        Assert.Equal({"TreeInspection", "F1", "Oak", "2", "10", "Good", "Low", ""}, {"_CLASS", "ParentFOID", "TreeSpecies", "StemCnt", "Height", "StructuralCondition", "WorkPriority", "Colour"}.Select(Function(s) F(s, sInsp(1))))
        ' No condition row names TreeNum 2, so F2's StructuralCondition stays empty.
        Assert.Equal({"F2", "Ash", ""}, {"ParentFOID", "TreeSpecies", "StructuralCondition"}.Select(Function(s) F(s, sInsp(2))))
    End Sub

    <Fact>
    Public Sub LinkLabel71_TreeAssets_OnePerPlaceKeepingTheLatestInspection()
        Dim sDir As String = NewFolder("x71")
        ' b and c sit at 101.5,101, inside a's polygon, with inspection years 2021 and 2020
        ' against a's 2019. d is a separate polygon carrying botanical_ rather than common_nam.
        File.WriteAllLines(sDir & "/insp.JFL", {"{Name:""insp""},",
            "{_FOID:""a"",_CLASS:""x"",_GEOM:""POLYGON((100 100 0,103 100 0,103 102 0,100 102 0,100 100 0))"",common_nam:""Oak"",inspecti_1:""2019""},",
            "{_FOID:""b"",_CLASS:""x"",_GEOM:""POINT(101.5 101.0)"",common_nam:""Oak"",height_met:""12"",inspecti_1:""2021""},",
            "{_FOID:""c"",_CLASS:""x"",_GEOM:""POINT(101.5 101.0)"",common_nam:""Oak"",inspecti_1:""2020""},",
            "{_FOID:""d"",_CLASS:""x"",_GEOM:""POLYGON((0 0 0,10 0 0,10 10 0,0 10 0,0 0 0))"",botanical_:""Fagus"",crown_spre:""4""},"})
        Assert.Equal({"done"}, ClickExtras("LinkLabel71", sDir & "/insp.JFL", sDir & "/assets.JFL"))
        Dim sLines() As String = File.ReadAllLines(sDir & "/assets.JFL")
        ' The three records at one place give the single b-Asset, taken from the 2021 inspection;
        ' d gives d-Asset.
        Assert.Equal({"b-Asset", "d-Asset"}, sLines.Select(Function(s) F("_FOID", s)))
        ' botanical_ and crown_spre come out as botName and spread, and d is classed TreeGroup.
        Assert.Equal({"TreeGroup", "Fagus", "4"}, {"_CLASS", "botName", "spread"}.Select(Function(s) F(s, sLines(1))))
        ' b keeps its point as written, with its common name, height and year under commonName,
        ' height and inspecti_1.
        Assert.Equal({"Tree", "POINT(101.5 101.0)", "Oak", "12", "2021"}, {"_CLASS", "_GEOM", "commonName", "height", "inspecti_1"}.Select(Function(s) F(s, sLines(0))))
    End Sub

    <Fact>
    Public Sub LinkLabel72_JoinedAssets_FilteredToThoseNearThinnedSitePoints()
        Dim sDir As String = NewFolder("x72"), sParts As String = NewFolder("x72_parts")
        File.WriteAllLines(sParts & "/a.JFL", {"{Name:""a""},", "{_FOID:""A1"",_GEOM:""POINT(900 0 0)""},", "{_FOID:""A2"",_GEOM:""POINT(1050 0 0)""},"})
        ' The parts hold A1 at X 900, A2 at 1050, A3 at 5500 and A4 at 3000.
        File.WriteAllLines(sParts & "/b.JFL", {"{_FOID:""A3"",_GEOM:""POINT(5500 0 0)""},", "{_FOID:""A4"",_GEOM:""POINT(3000 0 0)""},"})
        ' the second site lies within 500 of the first and is dropped; a line is no site
        File.WriteAllLines(sDir & "/sites.JFL", {"{_GEOM:""POINT(0 0 0)""},", "{_GEOM:""POINT(100 0 0)""},", "{_GEOM:""POINT(5000 0 0)""},", "{_GEOM:""LINESTRING(3000 10 0,3010 10 0)""},"})
        ' The message gives 2 kept of 5, which matches the joined file's five lines including its
        ' header.
        Assert.Equal({"2/5 Assets to load"}, ClickExtras("LinkLabel72", sDir & "/assets.JFL", sDir & "/sites.JFL", sDir & "/load.JFL", "BUC", sParts))
        ' All parts are joined into assets.JFL: a's header and the four records.
        Assert.Equal(5, File.ReadAllLines(sDir & "/assets.JFL").Length)
        Dim sLines() As String = File.ReadAllLines(sDir & "/load.JFL")
        ' The load file gets a fresh header with Name FilteredImport, User System and the company
        ' answer BUC.
        Assert.Equal({"FilteredImport", "System", "BUC"}, {"Name", "User", "Company"}.Select(Function(s) F(s, sLines(0))))
        ' A1, 900 from the first site, and A3, 500 from the third, are kept; A2 at 1050 and A4 are
        ' not. The IDs are sorted because the output order is not fixed.
        Assert.Equal({"A1", "A3"}, sLines.Skip(1).Select(Function(s) F("_FOID", s)).OrderBy(Function(s) s))
    End Sub

End Class
