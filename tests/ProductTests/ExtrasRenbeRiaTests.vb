''' <summary>
''' frmExtras.RenbeRia.vb's tools: RenbeRia forms, conditions and analysis, MX image fixing, the projection grid, DAC
''' matching, trimming to a boundary, the Future Networks preparation and the Dalvenix de-duplication.
''' </summary>
Public Class ExtrasRenbeRiaTests

    ''' <summary>
    ''' Each map row is a tab-separated number, layer and field name. Rows that share a layer make
    ''' one form, named after the layer with its space dropped. So Road Signs, with Height and
    ''' Colour, becomes RoadSigns.JSN holding two fields, and Lamps.JSN holds Type alone.
    ''' </summary>
    <Fact>
    Public Sub RenbeRiaFormsGetOneFormPerLayerWithItsFields()
        Dim sFolder As String = NewFolder("renberia_forms")
        Directory.CreateDirectory(Path.Combine(sFolder, "BASE"))
        ' BASE.TXT supplies the header line and the bracket pair that both expected forms repeat,
        ' with the fields placed between the brackets.
        File.WriteAllText(Path.Combine(sFolder, "BASE", "BASE.TXT"), "{FeatureType:""Point""}," & vbLf & "[" & vbLf & "]")
        Dim sMap As String = Path.Combine(sFolder, "map.txt")
        File.WriteAllLines(sMap, {"1" & vbTab & "Road Signs" & vbTab & "Height", "2" & vbTab & "Road Signs" & vbTab & "Colour", "3" & vbTab & "Lamps" & vbTab & "Type"})

        ' The two answers are the map file and the folder holding BASE, and the forms are written
        ' into that folder too.
        Assert.Equal({"done"}, ClickExtras("LinkLabel18", sMap, sFolder))

        ' Fields keep the map's row order, and each one is typed Text.
        Assert.Equal({"{FeatureType:""Point""},", "[", "{FieldName:""Height"",FieldType:""Text""},", "{FieldName:""Colour"",FieldType:""Text""},", "]"},
                     File.ReadAllLines(Path.Combine(sFolder, "RoadSigns.JSN")))
        Assert.Equal({"{FeatureType:""Point""},", "[", "{FieldName:""Type"",FieldType:""Text""},", "]"}, File.ReadAllLines(Path.Combine(sFolder, "Lamps.JSN")))
    End Sub

    <Fact>
    Public Sub RenbeRiaConditionsTrimTheirAssetLineToTheirChainages()
        Dim sFolder As String = NewFolder("renberia_cond")
        Dim sCond As String = Path.Combine(sFolder, "cond.txt"), sJFL As String = Path.Combine(sFolder, "raw.jfl"), sOut As String = Path.Combine(sFolder, "geom.txt")
        ' The first column matches a record's Linear_Nam, and the fourth and fifth columns are the
        ' start and end chainages; the x columns are filler.
        File.WriteAllLines(sCond, {"Main" & vbTab & "x" & vbTab & "x" & vbTab & "10" & vbTab & "30", "Side" & vbTab & "x" & vbTab & "x" & vbTab & "0" & vbTab & "5"})
        File.WriteAllLines(sJFL, {"{_FOID:""1"",_CLASS:""Road"",_GEOM:""LINESTRING(0 0,100 0)"",Linear_Nam:""Main""},",
                                  "{_FOID:""2"",_CLASS:""Road"",_GEOM:""LINESTRING(0 0,0 50)"",Linear_Nam:""Side""},"})

        Assert.Equal({"done"}, ClickExtras("LinkLabel19", sCond, sJFL, sOut))

        ' Main runs 100 along X from the origin, so chainages 10 to 30 give the part from X 10 to
        ' X 30. Side runs up Y, so 0 to 5 gives its first five units. Each point is written with
        ' three decimals and a zero Z.
        Assert.Equal({"Main" & vbTab & "LINESTRING(10.000 0.000 0.000,30.000 0.000 0.000)", "Side" & vbTab & "LINESTRING(0.000 0.000 0.000,0.000 5.000 0.000)"},
                     File.ReadAllLines(sOut))
        ' Cancelling the condition source stops the job, and the target keeps its rows.
        Assert.Empty(ClickExtras("LinkLabel19", Nothing, sJFL, sOut))
        ' The two rows written by the first run are still there.
        Assert.Equal(2, File.ReadAllLines(sOut).Length)
    End Sub

    <Fact>
    Public Sub FixMxImagesCopiesTheOnePanoramaEachRecordNames()
        ' The source tree holds only the first record's panorama. The second record's batch folder
        ' Site-360 exists without its file, and the third record's Gone batch has no folder at
        ' all.
        Dim sSource As String = NewFolder("mx_src"), sTarget As String = NewFolder("mx_target")
        Directory.CreateDirectory(Path.Combine(sSource, "s1-360", "Site-360"))
        File.WriteAllText(Path.Combine(sSource, "s1-360", "Site-360", "pre_Site_Panoramic_001.jpg"), "jpg1")
        Directory.CreateDirectory(Path.Combine(sTarget, "s1"))
        File.WriteAllLines(Path.Combine(sTarget, "s1", "s1.JFL"), {"{ImageName:""Site_panorama_001"",PanoBatch:""x/Site_panorama""},",
            "{ImageName:""Site_panorama_002"",PanoBatch:""x/Site_panorama""},", "{ImageName:""Gone_panorama_001"",PanoBatch:""x/Gone_panorama""},"})

        ' The answers are the source folder, the target folder and the suffix -360 that both
        ' source folder names carry.
        Assert.Equal({"Done"}, ClickExtras("LinkLabel20", sSource, sTarget, "-360"))

        ' The found panorama is copied under the record's ImageName with a .JPG extension, and its
        ' content is unchanged.
        Assert.Equal("jpg1", File.ReadAllText(Path.Combine(sTarget, "s1", "Site_panorama_001.JPG")))
        ' The report has one line per record, in the order of the JFL, and the text before each
        ' colon is that record's outcome.
        Assert.Equal({"Found", "sourcefile Not located", "sourceFolder Not located"},
                     File.ReadAllLines(Path.Combine(sTarget, "s1", "report.txt")).Select(Function(s) s.Split(":"c)(0)))
    End Sub

    <Fact>
    Public Sub ReorgProjectionFilesWritesOneCsvRowPerGridRow()
        Dim sFolder As String = NewFolder("gri")
        Dim sGRI As String = Path.Combine(sFolder, "grid.gri")
        ' The header's 55, 100, 0.02 and 0.5 reappear as the first row label, the first offset,
        ' the drop per row label and the step between offsets. The second row's values run on
        ' across lines, so 4 to 11 and the lone 12 form one CSV row.
        File.WriteAllLines(sGRI, {"h 55 100 x 0.02 0.5", " 1  2   3", "4 5 6 7 8 9 10 11", "12"})

        ClickExtras("LinkLabel21", sGRI)

        ' Row labels carry seven decimals, and every row, the offsets row included, ends with a
        ' comma.
        Assert.Equal({"offsets,100,100.5,101,", "55.0000000,1,2,3,", "54.9800000,4,5,6,7,8,9,10,11,12,"}, File.ReadAllLines(Path.Combine(sFolder, "grid.CSV")))
        ClickExtras("LinkLabel21") ' a cancelled prompt stops the job
    End Sub

    <Fact>
    Public Sub RenbeRiaAnalysisTabulatesTheAssetsAcrossThePoint()
        Dim sFolder As String = NewFolder("renberia_an")
        Dim sJFL As String = Path.Combine(sFolder, "full.jfl")
        ' The point 50,1 is 1 from road A, 19 from kerb B and 199 from kerb E, which is left out.
        ' C and D point back to A1 through CONFIRM_ID.
        File.WriteAllLines(sJFL, {"{_FOID:""A"",_CLASS:""Road"",_GEOM:""LINESTRING(0 0,100 0)"",Linear_Nam:""A1"",XSP:""CL""},",
            "{_FOID:""B"",_CLASS:""Kerb"",_GEOM:""LINESTRING(0 20,100 20)"",Linear_Nam:""B1"",XSP:""L""},",
            "{_FOID:""C"",_CLASS:""Road_Condition"",_GEOM:""POINT(50 10)"",CONFIRM_ID:""A1"",CONDITION_SCORE:""3""},",
            "{_FOID:""D"",_CLASS:""Road_Defect"",_GEOM:""POINT(52 -3)"",CONFIRM_ID:""A1"",DEFECT_TYPE:""Pothole""},",
            "{_FOID:""E"",_CLASS:""Kerb"",_GEOM:""LINESTRING(0 200,100 200)"",Linear_Nam:""E1""},"})

        ClickExtras("LinkLabel22", sJFL, "50,1")

        ' AllMatches opens with a record whose _FOID is 1, followed by A to D in file order.
        Assert.Equal({"1", "A", "B", "C", "D"}, File.ReadAllLines(Path.Combine(sFolder, "AllMatches.JFL")).Select(Function(s) F("_FOID", s)))
        Dim sTab As String() = File.ReadAllLines(Path.Combine(sFolder, "TabularData.JFL"))
        ' A1's row takes condition score 3 from C and defect type Pothole from D, both joined
        ' through CONFIRM_ID.
        Assert.Equal({"A1", "CL", "3", "Pothole"}, {"AssetID", "XSP", "Condition", "Defects"}.Select(Function(k) F(k, sTab(0))))
        ' No condition or defect points at B1, so its row holds the NoCondition and NoDefect
        ' placeholders.
        Assert.Equal({"B1", "L", "NoCondition", "NoDefect"}, {"AssetID", "XSP", "Condition", "Defects"}.Select(Function(k) F(k, sTab(1))))
        ' Only the linear assets get rows; C and D add none of their own.
        Assert.Equal(2, sTab.Length)
        ClickExtras("LinkLabel22") ' a cancelled prompt stops the job
    End Sub

    <Fact>
    Public Sub FindDacMatchCopiesTheFilesHoldingTheCriterion()
        Dim sFolder As String = NewFolder("dac")
        ' Only .dac files are searched, and a file matches when the criterion appears anywhere in
        ' its text. So a.dac and c.dac are copied into a Match subfolder. b.dac differs by one
        ' digit, and d.txt holds the criterion but has the wrong extension.
        File.WriteAllText(Path.Combine(sFolder, "a.dac"), "xx NI-GY-05b-18 yy")
        File.WriteAllText(Path.Combine(sFolder, "b.dac"), "NI-GY-05b-19")
        File.WriteAllText(Path.Combine(sFolder, "c.dac"), "NI-GY-05b-18")
        File.WriteAllText(Path.Combine(sFolder, "d.txt"), "NI-GY-05b-18")

        Assert.Equal({"done"}, ClickExtras("LinkLabel23", sFolder, "*.dac", "NI-GY-05b-18"))

        ' The names are sorted because the file system's listing order is not fixed.
        Assert.Equal({"a.dac", "c.dac"}, Directory.GetFiles(Path.Combine(sFolder, "Match")).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub TrimToBoundKeepsWhatLiesInside()
        Dim sFolder As String = NewFolder("trimbound")
        Dim sRoads As String = Path.Combine(sFolder, "Roads.JFL"), sBound As String = Path.Combine(sFolder, "Bound.JFL")
        ' R1 runs along Y 5 and crosses the square 0 to 10, so it is cut at both sides. R2 and P2
        ' lie wholly outside the square, and P1 lies inside it.
        File.WriteAllLines(sRoads, {"{_FOID:""R1"",_CLASS:""Road"",_GEOM:""LINESTRING(-10 5,20 5)""},", "{_FOID:""R2"",_CLASS:""Road"",_GEOM:""LINESTRING(50 50,60 60)""},",
                                    "{_FOID:""P1"",_CLASS:""Sign"",_GEOM:""POINT(5 5)""},", "{_FOID:""P2"",_CLASS:""Sign"",_GEOM:""POINT(50 5)""},"})
        File.WriteAllText(sBound, "{_FOID:""B"",_CLASS:""Bound"",_GEOM:""POLYGON((0 0,10 0,10 10,0 10,0 0))""},")

        ' The first answer is the file to trim and the second is the boundary; results go to
        ' TrimResults.JFL beside them.
        ClickExtras("LinkLabel24", sRoads, sBound)

        Dim sOut As String() = File.ReadAllLines(Path.Combine(sFolder, "TrimResults.JFL"))
        Assert.Equal({"R1", "P1"}, sOut.Select(Function(s) F("_FOID", s)))
        ' R1's span of -10 to 20 is clipped to 0 to 10 and written with three decimals and a zero
        ' Z.
        Assert.Equal("LINESTRING(0.000 5.000 0.000,10.000 5.000 0.000)", F("_GEOM", sOut(0)))
    End Sub

    <Fact>
    Public Sub FutureNetworksPrepReheadsTheJobForFns()
        Dim sFolder As String = NewFolder("fns")
        Dim sRaw As String = Path.Combine(sFolder, "york.jfl")
        File.WriteAllLines(sRaw, {"{Name:""York"",Company:""X"",User:""u""}", "{_FOID:""1"",_CLASS:""Pole"",_GEOM:""POINT(1 2 0)""},",
                                  "{_FOID:""2"",_CLASS:""Duct"",_GEOM:""LINESTRING(1 2,3 4)""},"})

        ClickExtras("LinkLabel25", sRaw)

        ' The output is named after the input with -Mod added.
        Dim sOut As String() = File.ReadAllLines(Path.Combine(sFolder, "york-Mod.JFL"))
        ' Name is kept while Company X becomes FNS, and both feature records follow in their
        ' original order.
        Assert.Equal({"York", "FNS"}, {F("Name", sOut(0)), F("Company", sOut(0))})
        Assert.Equal({"1", "2"}, sOut.Skip(1).Select(Function(s) F("_FOID", s)))
    End Sub

    <Fact>
    Public Sub DeDupDalvenixRenamesRepeatedFoids()
        Dim sFolder As String = NewFolder("dedup")
        File.WriteAllLines(Path.Combine(sFolder, "g-NonDups.JFL"), {"{Name:""g""}", "{_FOID:""17"",_CLASS:""Gully""},", "{_FOID:""18"",_CLASS:""Gully""},",
                                                                    "{_FOID:""17"",_CLASS:""Gully""},"})

        ' Only g-NonDups.JFL is written. The answer g.JFL is the base name from which the tool
        ' finds that file and names its g-AllUnique.JFL output.
        Assert.Equal({"Done"}, ClickExtras("LinkLabel26", Path.Combine(sFolder, "g.JFL")))

        ' The header has no _FOID and 18 stays as it is. The second 17 becomes 17-3, where 3
        ' matches its line position with the header counted as 0.
        Assert.Equal({"", "17", "18", "17-3"}, File.ReadAllLines(Path.Combine(sFolder, "g-AllUnique.JFL")).Select(Function(s) F("_FOID", s)))
    End Sub

End Class
