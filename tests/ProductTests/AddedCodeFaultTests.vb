Imports NetTopologySuite.IO.Esri

''' <summary>
''' Jobs that gave wrong results through the added helpers: JSON keys inside a .dac file's text (frmExtras "Fix OVIS21
''' LatLng"), the json column of a query read for an e-mail list (GenerateEmails), and the shapefiles of the carto
''' and export jobs written in the grid their .PRJ names (PublishToCarto, PrepareForExport).
''' </summary>
Public Class AddedCodeFaultTests

    ''' <summary>A test's HOME with the desktop settings and the company's own settings.</summary>
    Private Shared Function NewCompanyHome(sCompany As String, ParamArray sCompanySettings() As String) As String
        ' The company's settings sit in a folder named after the company inside the desktop
        ' settings folder, and the export step later appends to that same file.
        Dim sHome As String = NewFolder("acf_home")
        Directory.CreateDirectory(Path.Combine(sHome, "Daldarix", sCompany & " DaldaRix"))
        ' The desktop settings file is written empty, so only the company's own settings differ
        ' between runs.
        File.WriteAllText(Path.Combine(sHome, "Daldarix", "settings.txt"), "")
        File.WriteAllLines(Path.Combine(sHome, "Daldarix", sCompany & " DaldaRix", "settings.txt"), sCompanySettings)
        Return sHome
    End Function

    ''' <summary>A company root holding the asset store's connection, with the records stored for the company.</summary>
    Private Shared Function NewRoot(sCompany As String, ParamArray sRecords() As String) As String
        Dim sRoot As String = NewFolder("acf_root")
        Dim sConnection As String = Path.Combine(sRoot, "KportalHostedPostGIS.postgisconnection")
        File.WriteAllText(sConnection, "127.0.0.1;5433;kportal;postgres;;0")
        ' The first line of Store.JFL is the header record and each following line is one asset
        ' record, so the header is never counted as an asset.
        File.WriteAllLines(Path.Combine(sRoot, "Store.JFL"), {"{NAME:""Store""},"}.Concat(sRecords))
        ' The number loaded must equal the number of records passed, so a record the loader
        ' rejected fails the helper before any test uses the root.
        Assert.Equal(sRecords.Length, New pelrito.clsJFLtoPostGIS().clsJFLtoGlobalPOSTGIS(sCompany, "bob", Path.Combine(sRoot, "Store.JFL"), sConnection, "kglobal.tblasset"))
        Return sRoot
    End Function

    <Fact>
    Public Sub FixOvisLatLng_AttributesInsideTheCommandText()
        ' Output goes to a separate folder, so only the files that were changed appear there.
        Dim sSource As String = NewFolder("dac_src"), sTarget As String = NewFolder("dac_out")
        ' c.dac sits in a subfolder, yet the listing below expects it at the top of the target
        ' folder.
        Directory.CreateDirectory(Path.Combine(sSource, "sub"))
        Dim sHead As String = "{""Command"":""Reflection.Commands.AddAsset"",""Parameters"":[{""Company"":""OVIS"","
        ' Lat and Lng are 0.0, and the wanted values are quoted strings under OrigLATITUDE and
        ' OrigLONGITUDE inside the %22-encoded Text.
        File.WriteAllText(Path.Combine(sSource, "a.dac"), sHead & """Lat"":0.0,""Lng"":0.0,""EastNorth"":""0 0"",""Text"":""{%22Class%22:%22Pole%22,%22OrigLATITUDE%22:%22-23.5505%22,%22OrigLONGITUDE%22:%22-46.6333%22}""}]}")
        ' Here Lat and Lng are already non-zero, and the Text holds unquoted Latitude and
        ' Longitude numbers, which the expected output still takes over.
        File.WriteAllText(Path.Combine(sSource, "sub", "c.dac"), sHead & """Lat"":51.5,""Lng"":-0.1,""EastNorth"":""0 0"",""Text"":""{%22Latitude%22:-22.9068,%22Longitude%22:-43.1729}""}]}")
        ' already in place: left alone
        File.WriteAllText(Path.Combine(sSource, "b.dac"), sHead & """Lat"":-15.79,""Lng"":-47.88,""EastNorth"":""0 0"",""Text"":""{%22OrigLATITUDE%22:%221%22,%22OrigLONGITUDE%22:%222%22}""}]}")

        ' Three files are read and two are changed, so the run reports "2 fixed".
        Assert.Equal({"2 fixed"}, ClickExtras("LinkLabel67", sSource, sTarget))
        ' GetFiles does not search subfolders, so c.dac must have been written flat, and b.dac
        ' must be absent.
        Assert.Equal({"a.dac", "c.dac"}, Directory.GetFiles(sTarget).Select(AddressOf Path.GetFileName).OrderBy(Function(s) s))
        ' Only the head and the new Lat and Lng are checked; the EastNorth value and the rest of
        ' the line may differ.
        Assert.StartsWith(sHead & """Lat"":-23.5505,""Lng"":-46.6333,""EastNorth"":", File.ReadAllText(Path.Combine(sTarget, "a.dac")))
        Assert.StartsWith(sHead & """Lat"":-22.9068,""Lng"":-43.1729,""EastNorth"":", File.ReadAllText(Path.Combine(sTarget, "c.dac")))
    End Sub

    ''' <summary>
    ''' GenerateEmails queues its e-mail under a literal C:\ folder, so its List columns are checked where they rest: a
    ''' row of the asset store's query as QueryToEmail reads it, its json cell ("json|{...}") read field by field.
    ''' </summary>
    <Fact>
    Public Sub EmailListColumns_QueryCellsOfTheJsonColumnAreRead()
        ' A unique company keeps this test's rows apart from others in the shared kglobal.tblasset
        ' table.
        Dim sCompany As String = Unique("ML")
        Dim sRoot As String = NewRoot(sCompany, "{_FOID:""" & sCompany & "-1"",_CLASS:""Gully"",_GEOM:""POINT(-0.1 51.5)"",Depth:""1.5"",Material:""PVC""},",
                                      "{_FOID:""" & sCompany & "-2"",_CLASS:""Gully"",_GEOM:""POINT(-0.2 51.6)"",Depth:""2.25"",Material:""Clay""},")
        ' <TABLE> stands for the table named in the call, and ORDER BY foid puts record -1 before
        ' record -2, which the expected array depends on.
        Dim sReply As String = New pelrito.clsJFLtoPostGIS().Query(Path.Combine(sRoot, "KportalHostedPostGIS.postgisconnection"), "kglobal.tblasset",
                                                                  "SELECT foid,json FROM <TABLE> WHERE company='" & sCompany & "' ORDER BY foid", "|")
        ' Each reply line is split on tabs, and field 1 is taken as the json cell, since foid is
        ' selected before json.
        Dim sCells = sReply.Split(Environment.NewLine).Select(Function(s) getCSVField(1, s, vbTab))
        ' The expected texts pair each record's Depth and Material in foid order, for example "1.5
        ' PVC" for record -1.
        Assert.Equal({"1.5 PVC", "2.25 Clay"}, sCells.Select(Function(s) F("Depth", s) & " " & F("Material", s)))
    End Sub

    <Fact>
    Public Sub CartoAndExportShapefiles_LatLongRecordsInTheGridOfThePrj()
        Dim sCompany As String = Unique("SG")
        ' Both class names carry the unique company, so their staging zips and form files cannot
        ' clash with other runs.
        Dim sClass As String = "Gully" & sCompany, sIrish As String = "Valve" & sCompany
        ' G1 and G2 are already in grid coordinates
        Dim sStore As String = NewRoot(sCompany, "{_FOID:""L1"",_CLASS:""" & sClass & """,_GEOM:""POINT(-0.1276 51.5072)""},", "{_FOID:""G1"",_CLASS:""" & sClass & """,_GEOM:""POINT(530000 180000)""},",
                "{_FOID:""D1"",_CLASS:""" & sIrish & """,_GEOM:""POINT(-6.2603 53.3498)""},", "{_FOID:""G2"",_CLASS:""" & sIrish & """,_GEOM:""POINT(715000 734000)""},")
        ' WriteAllLines ends the file with a newline, so the GPSPROJECTION line appended later
        ' lands on its own line.
        Dim sHome As String = NewCompanyHome(sCompany, "SKIPFTPSEND=true")
        ' Yields the first comma-separated piece of the .PRJ text, then one "FOID X Y" entry per
        ' shapefile feature, with coordinates rounded to whole units.
        Dim Points = Function(sRoot As String, sCls As String)
                         Using z As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(Path.Combine(sRoot, "StageingArea", sCls & ".ZIP")), fsShp As New MemoryStream, fsDbf As New MemoryStream
                             z(sCls & ".SHP").Extract(fsShp)
                             z(sCls & ".DBF").Extract(fsDbf)
                             ' Extract leaves each stream at its end, so both are rewound before
                             ' the shapefile reader starts.
                             fsShp.Position = 0 : fsDbf.Position = 0
                             Dim oPrj As New MemoryStream
                             z(sCls & ".PRJ").Extract(oPrj)
                             Return {Text.Encoding.ASCII.GetString(oPrj.ToArray).Split(","c)(0)}.Concat(Shapefile.ReadAllFeatures(fsShp, fsDbf).
                                 Select(Function(o) o.Attributes("FOID").ToString & " " & Math.Round(o.Geometry.Coordinate.X) & " " & Math.Round(o.Geometry.Coordinate.Y))).ToArray
                         End Using
                     End Function
        ' Every class gets the same form file: a Point feature-type header, then an empty list.
        Dim sForms As String() = {"{FeatureType:""Point""},", "[", "]"}
        Dim sRoots As String() = {sStore, NewFolder("acf_export")}
        ' The export root starts empty apart from a copy of the store's connection file and the
        ' form files.
        File.Copy(Path.Combine(sStore, "KportalHostedPostGIS.postgisconnection"), Path.Combine(sRoots(1), "KportalHostedPostGIS.postgisconnection"))
        For Each sRoot In sRoots
            Directory.CreateDirectory(Path.Combine(sRoot, "Forms"))
            File.WriteAllLines(Path.Combine(sRoot, "Forms", sClass & ".JSN"), sForms)
            File.WriteAllLines(Path.Combine(sRoot, "Forms", sIrish & ".JSN"), sForms)
        Next

        ' British National Grid by default
        Assert.Equal(0, RunProgram(ProgramPath("008_selnoNia", "selnoNia"), "K-" & sCompany & " | PublishToCarto | " & sRoots(0) & " | featclass='" & sClass & "' | kglobal.tblasset", sHome))
        ' Only the featclass records appear: lat/long L1 (-0.1276, 51.5072) is expected at 530043
        ' 180358, while G1 keeps its grid values.
        Assert.Equal({"PROJCS[""British_National_Grid""", "L1 530043 180358", "G1 530000 180000"}, Points(sRoots(0), sClass))

        ' Adding GPSPROJECTION=ITM to the company settings changes the .PRJ expected from the
        ' export run.
        File.AppendAllText(Path.Combine(sHome, "Daldarix", sCompany & " DaldaRix", "settings.txt"), "GPSPROJECTION=ITM" & vbCrLf)
        ' This filter begins with " AND" and carries its own ORDER BY gid, which fixes D1 before
        ' G2 in the expected array.
        Assert.Equal(0, RunProgram(ProgramPath("008_selnoNia", "selnoNia"), "K-" & sCompany & " | PrepareForExport | " & sRoots(1) & " |  AND featclass='" & sIrish & "' ORDER BY gid | kglobal.tblasset", sHome))
        ' D1 at (-6.2603, 53.3498) is expected at 715827 734698, while G2 stays unchanged.
        Assert.Equal({"PROJCS[""IRENET95_Irish_Transverse_Mercator""", "D1 715827 734698", "G2 715000 734000"}, Points(sRoots(1), sIrish))
    End Sub

End Class
