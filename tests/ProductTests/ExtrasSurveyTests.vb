''' <summary>
''' frmExtras.Survey.vb's tools: forms to tables and map styles, heights from nearby levels, field name and field
''' clean-ups, profile outliers, chainage marks, pot re-positioning and empty JPGs restored from the archive.
''' </summary>
Public Class ExtrasSurveyTests

    <Fact>
    Public Sub JsnToXlsTabulatesTheFieldsOfEachFormInAFolder()
        Dim sFolder As String = NewFolder("jsntoxls")
        ' Each form's field entries sit between its brackets. Kind lists ListEntries before
        ' Default and has no FieldLength.
        File.WriteAllLines(Path.Combine(sFolder, "f1.jsn"), {"{FeatureType:""Point""},", "[", "{FieldName:""Size"",FieldType:""Numeric"",FieldLength:""5""},",
                                                              "{FieldName:""Kind"",FieldType:""List"",ListEntries:""A,B"",Default:""A""},", "]"})
        File.WriteAllLines(Path.Combine(sFolder, "f2.jsn"), {"{FeatureType:""Linear""},", "[", "{FieldName:""Note"",FieldType:""Text""},", "]"})

        ' The answer is the folder, and each form yields a .TXT with the same base name beside it.
        Assert.Equal({"done"}, ClickExtras("LinkLabel32", sFolder))

        Dim sHead As String = String.Join(vbTab, {"FieldName", "FieldType", "FieldLength", "Default", "ListEntries"})
        ' Columns keep a fixed order whatever order a field's keys take, and missing keys give
        ' empty cells. So Kind's Default A comes before its ListEntries A,B.
        Assert.Equal({sHead, String.Join(vbTab, {"Size", "Numeric", "5", "", ""}), String.Join(vbTab, {"Kind", "List", "", "A", "A,B"})},
                     File.ReadAllLines(Path.Combine(sFolder, "f1.TXT")))
        ' The header line and the brackets give no rows.
        Assert.Equal({sHead, String.Join(vbTab, {"Note", "Text", "", "", ""})}, File.ReadAllLines(Path.Combine(sFolder, "f2.TXT")))
    End Sub

    <Fact>
    Public Sub BuildFormCssWritesEachFormsMapStyle()
        ' The test does not create TorveNo, so the tool makes the output folder itself.
        Dim sForms As String = NewFolder("css_forms"), sOut As String = Path.Combine(NewFolder("css_web"), "TorveNo")
        ' FeatureStyling holds a colour and a width. Point forms use them for marker-fill and
        ' marker-width, and Linear forms for line-color and line-width.
        File.WriteAllLines(Path.Combine(sForms, "Signs.JSN"), {"{FeatureType:""Point"",FeatureStyling:""Red,8""},", "[", "]"})
        File.WriteAllLines(Path.Combine(sForms, "Pipes.JSN"), {"{FeatureType:""Linear"",FeatureStyling:""Blue,2""},", "[", "]"})

        Assert.Equal({"Done"}, ClickExtras("LinkLabel34", sForms, sOut))

        ' Each form gets one CSS file named after it, with the form's name as the selector.
        Assert.Equal("#Signs { marker-fill: Red; marker-width: 8; }", File.ReadAllText(Path.Combine(sOut, "Signs.CSS")).Trim)
        Assert.Equal("#Pipes { line-color: Blue; line-width: 2; }", File.ReadAllText(Path.Combine(sOut, "Pipes.CSS")).Trim)
    End Sub

    <Fact>
    Public Sub Mk3dTakesHeightsFromTheNearestLevel()
        Dim sFolder As String = NewFolder("mk3d")
        Dim sSource As String = Path.Combine(sFolder, "a.JFL"), sTarget As String = Path.Combine(sFolder, "a2.JFL")
        ' D1 at X 0 has height 5 and D2 at X 10 has height 7. The pipe L1 runs from X 1 to X 9,
        ' and the manhole P1 sits at X 2.
        File.WriteAllLines(sSource, {"{_FOID:""D1"",_CLASS:""Lvl"",_GEOM:""POINT(0 0 5)""},", "{_FOID:""D2"",_CLASS:""Lvl"",_GEOM:""POINT(10 0 7)""},",
                                     "{_FOID:""L1"",_CLASS:""Pipe"",_GEOM:""LINESTRING(1 0 0,9 0 0)""},", "{_FOID:""P1"",_CLASS:""MH"",_GEOM:""POINT(2 0 0)""},"})

        Assert.Equal({"Done"}, ClickExtras("LinkLabel35", sSource, sTarget))

        Dim sOut As String() = File.ReadAllLines(sTarget)
        ' X 1 is nearer D1 and X 9 nearer D2, so the pipe's vertices take heights 5 and 7. Records
        ' keep their places, so L1 is still the third line.
        Assert.Equal("LINESTRING(1.000 0.000 5.000,9.000 0.000 7.000)", F("_GEOM", sOut(2)))
        ' P1 at X 2 is 2 from D1 and 8 from D2, so it takes height 5.
        Assert.Equal(5.0, New pelritoMaths.dPT3d(F("_GEOM", sOut(3))).Z)
    End Sub

    <Fact>
    Public Sub RemoveSpacesRenamesTheFieldsOfRecordsInPlace()
        Dim sJFL As String = Path.Combine(NewFolder("nospaces"), "MH.JFL")
        ' The header line has spaced names too, but the test expects it to stay untouched.
        File.WriteAllLines(sJFL, {"{Name:""a b"",Job Name:""x""}", "{_FOID:""1"",_CLASS:""MH"",Cover Level:""3"",Pipe Size:""4""},",
                                  "{_FOID:""2"",_CLASS:""MH"",Cover Level:""5""},"})

        Assert.Equal({"Done"}, ClickExtras("LinkLabel36", sJFL))

        Dim sOut As String() = File.ReadAllLines(sJFL)
        Assert.Equal("{Name:""a b"",Job Name:""x""}", sOut(0))
        ' The file is rewritten in place. Spaces inside record field names become underscores, and
        ' the field order is kept.
        Assert.Equal({"_FOID", "_CLASS", "Cover_Level", "Pipe_Size"}, pelritoUtils.ExtractJSONFieldNames(sOut(1)))
        ' Values carry over under the renamed fields.
        Assert.Equal("5", F("Cover_Level", sOut(2)))
    End Sub

    <Fact>
    Public Sub BestFitOutliersListsTheSurfaceRowsOffTheLine()
        Dim sCSV As String = Path.Combine(NewFolder("bestfit"), "profile.csv")
        ' Each p row's third value equals its last, except p3 (3.05 against 3) and p6 (5.97
        ' against 6).
        Dim dY As Double() = {0, 1, 2, 3.05, 4, 5, 5.97, 7}
        ' The extra q row, with 9 against 2, lies far off the line but has 12 instead of 11 in its
        ' ninth column.
        File.WriteAllLines(sCSV, Enumerable.Range(0, 8).Select(Function(i) "p" & i & ",c," & dY(i) & ",3,4,5,6,7,11," & i).Concat({"q,c,9,3,4,5,6,7,12,2"}))

        ' The message counts the outliers found, 2 here.
        Assert.Equal({"2outliers"}, ClickExtras("LinkLabel37", sCSV))

        ' profile-Out.CSV lists only p3 and p6; q, with its different ninth column, is not listed.
        Assert.Equal({"p3", "p6"}, File.ReadAllLines(Path.Combine(Path.GetDirectoryName(sCSV), "profile-Out.CSV")).Select(Function(s) s.Split(","c)(0)))
    End Sub

    <Fact>
    Public Sub RemoveFieldsDropsTheExportOnlyFields()
        Dim sJFL As String = Path.Combine(NewFolder("reload"), "net.JFL")
        ' geomlen, llgeom, company, AnnScale, AnnXoffset, AnnYoffset and jobname are the fields to
        ' drop across the two records.
        File.WriteAllLines(sJFL, {"{_FOID:""1"",_CLASS:""Pipe"",geomlen:""3"",llgeom:""x"",Size:""100"",company:""c""},",
                                  "{_FOID:""2"",_CLASS:""Pipe"",AnnScale:""1"",AnnXoffset:""2"",AnnYoffset:""3"",jobname:""j"",Size:""150""},"})

        Assert.Equal({"done"}, ClickExtras("LinkLabel38", sJFL))

        ' The cleaned records go to a new file beside the source, named with -Reload added.
        Dim sOut As String() = File.ReadAllLines(Path.Combine(Path.GetDirectoryName(sJFL), "net-Reload.JFL"))
        ' Only _FOID, _CLASS and Size remain, in their original order, and their values are kept.
        Assert.Equal({"_FOID", "_CLASS", "Size"}, pelritoUtils.ExtractJSONFieldNames(sOut(0)))
        Assert.Equal({"_FOID", "_CLASS", "Size"}, pelritoUtils.ExtractJSONFieldNames(sOut(1)))
        Assert.Equal("150", F("Size", sOut(1)))
    End Sub

    <Fact>
    Public Sub GenChainageMarksPlacesMarkersAlongEachLine()
        Dim sJFL As String = Path.Combine(NewFolder("chainage"), "net.JFL")
        ' N runs 250 up Y and E runs 150 along X. P is a point and gives no markers.
        File.WriteAllLines(sJFL, {"{_FOID:""N"",_CLASS:""Road"",_GEOM:""LINESTRING(0 0,0 250)""},", "{_FOID:""E"",_CLASS:""Road"",_GEOM:""LINESTRING(0 0,150 0)""},",
                                  "{_FOID:""P"",_CLASS:""Sign"",_GEOM:""POINT(5 5)""},"})

        ' The second answer is the marker spacing, 100.
        Assert.Equal({"done"}, ClickExtras("LinkLabel39", sJFL, "100"))

        Dim sOut As String() = File.ReadAllLines(Path.Combine(Path.GetDirectoryName(sJFL), "net-ChainagePoints.JFL"))
        ' Markers start at 0 and step by 100 while they stay within the line. So N, 250 long, gets
        ' 0, 100 and 200, and E, 150 long, gets 0 and 100. A line's far end gets no marker of its
        ' own.
        Assert.Equal({"0", "100", "200", "0", "100"}, sOut.Select(Function(s) F("Chainage", s)))
        ' Markers on N, which runs up Y, are angled 0, and those on E, which runs along X, are
        ' angled 90.
        Assert.Equal({"0", "0", "0", "90", "90"}, sOut.Select(Function(s) F("TextAngle", s)))
        ' The third marker sits at Y 200 on N, and the fifth at X 100 on E.
        Assert.Equal({200.0, 100.0}, {New pelritoMaths.dPT3d(F("_GEOM", sOut(2))).Y, New pelritoMaths.dPT3d(F("_GEOM", sOut(4))).X})
        Assert.All(sOut, Sub(s) Assert.Equal("ChainMarker", F("_CLASS", s)))
    End Sub

    <Fact>
    Public Sub RePosPotsTakesTheDesignGeometryOfEachPotToFix()
        Dim sFolder As String = NewFolder("repos")
        Dim sCurrent As String = Path.Combine(sFolder, "pots.JFL"), sFix As String = Path.Combine(sFolder, "fix.JFL")
        Dim sDesign As String = Path.Combine(sFolder, "design.JFL"), sNew As String = Path.Combine(sFolder, "pots2.JFL")
        ' Pots and design records share only the trailing number, so SN-GL-P-101 pairs with
        ' CD-101.
        File.WriteAllLines(sCurrent, {"{_FOID:""SN-GL-P-101"",_CLASS:""Pot"",_GEOM:""POINT(0 0 0)""},", "{_FOID:""SN-GL-P-102"",_CLASS:""Pot"",_GEOM:""POINT(1 1 0)""},",
                                      "{_FOID:""SN-GL-P-103"",_CLASS:""Pot"",_GEOM:""POINT(2 2 0)""},"})
        ' Only 101 and 103 are listed for fixing.
        File.WriteAllLines(sFix, {"{_FOID:""SN-GL-P-101""},", "{_FOID:""SN-GL-P-103""},"})
        File.WriteAllLines(sDesign, {"{_FOID:""CD-101"",_GEOM:""POINT(5 5 0)""},", "{_FOID:""CD-102"",_GEOM:""POINT(6 6 0)""},", "{_FOID:""CD-103"",_GEOM:""POINT(7 7 0)""},"})

        ' The answers are the current pots, the fix list, the design and the new file.
        Assert.Equal({"Done"}, ClickExtras("LinkLabel40", sCurrent, sFix, sDesign, sNew))

        Dim sOut As String() = File.ReadAllLines(sNew)
        Assert.Equal({"SN-GL-P-101", "SN-GL-P-103"}, sOut.Select(Function(s) F("_FOID", s)))
        ' Only the fixed pots are written, each with its design geometry copied as written; 102 is
        ' left out.
        Assert.Equal({"POINT(5 5 0)", "POINT(7 7 0)"}, sOut.Select(Function(s) F("_GEOM", s)))
    End Sub

    <Fact>
    Public Sub ReplaceZeroJpgsRestoresEmptyPicturesFromTheArchive()
        Dim sFolder As String = NewFolder("zerojpg")
        Directory.CreateDirectory(Path.Combine(sFolder, "Archived"))
        ' a.jpg and c.jpg are empty, and b.jpg has content.
        File.WriteAllText(Path.Combine(sFolder, "a.jpg"), "")
        File.WriteAllText(Path.Combine(sFolder, "b.jpg"), "keep")
        File.WriteAllText(Path.Combine(sFolder, "c.jpg"), "")
        File.WriteAllText(Path.Combine(sFolder, "Archived", "a_1.jpg"), "arch")
        ' a has two archived versions: a_1 with content and a_2 empty.
        File.WriteAllText(Path.Combine(sFolder, "Archived", "a_2.jpg"), "")
        File.WriteAllText(Path.Combine(sFolder, "Archived", "b_1.jpg"), "other")

        Assert.Equal({"done"}, ClickExtras("LinkLabel41", sFolder))

        ' a takes the content of a_1, its non-empty archived copy. b keeps its own content despite
        ' b_1. c has nothing archived and stays empty.
        Assert.Equal({"arch", "keep", ""}, {"a", "b", "c"}.Select(Function(s) File.ReadAllText(Path.Combine(sFolder, s & ".jpg"))))
    End Sub

End Class
