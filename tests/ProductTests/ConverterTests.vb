Imports pelrito

''' <summary>
''' The JFL converters' rules and format round-trips that no console job test (ConsoleJobTests) takes, called as
''' frmMaster/frmExtras call them.
''' </summary>
Public Class ConverterTests
    Implements IDisposable

    ' desktop settings a test changes, put back afterwards
    Private ReadOnly _lOldSettings As New List(Of KeyValuePair(Of String, String))

    ''' <summary>
    ''' Saves the key's current desktop value before overwriting it, so Dispose can put it back.
    ''' Setting the same key twice saves two entries, and because Dispose restores them in reverse,
    ''' the key ends at its value from before the first change.
    ''' </summary>
    Private Sub SetConfig(sKey As String, sValue As String)
        _lOldSettings.Add(New KeyValuePair(Of String, String)(sKey, pelritoUtils.GetConfigSetting(sKey)))
        pelritoUtils.SetConfigSetting(sKey, sValue)
    End Sub

    ''' <summary>
    ''' xUnit builds a fresh instance for each test and disposes it afterwards, so each test's
    ''' settings are undone before the next test runs. Restoring newest first matters when a key was
    ''' changed more than once.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each kv In Enumerable.Reverse(_lOldSettings)
            pelritoUtils.SetConfigSetting(kv.Key, kv.Value)
        Next
    End Sub

    ''' <summary>
    ''' Writes a header line carrying Name and User, then each record line exactly as given,
    ''' trailing commas included. Any existing file is overwritten, and the return value is
    ''' &lt;folder&gt;\&lt;name&gt;.JFL.
    ''' </summary>
    Private Shared Function WriteJFL(sFolder As String, sName As String, ParamArray sRecs() As String) As String
        Dim sJFL As String = Path.Combine(sFolder, sName & ".JFL")
        File.WriteAllLines(sJFL, {"{Name:""" & sName & """,User:""tester""}"}.Concat(sRecs))
        Return sJFL
    End Function

    ''' <summary>
    ''' Drops every line whose _CLASS is empty, which removes the header and any blank lines. Order
    ''' is kept, so tests can check records by position.
    ''' </summary>
    Private Shared Function Recs(sJFL As String) As List(Of String)
        Return File.ReadAllLines(sJFL).Where(Function(s) pelritoUtils.ExtractJSONfield("_CLASS", s) <> "").ToList
    End Function

    ''' <summary>
    ''' Each field spec is "Name:Type", split at the colon; a spec without a colon throws on index
    ''' 1. The file is a styling line, "[", one field object per spec in the given order, then "]".
    ''' </summary>
    Private Shared Sub WriteForm(sForms As String, sClass As String, ParamArray sFields() As String)
        Directory.CreateDirectory(sForms)
        File.WriteAllLines(Path.Combine(sForms, sClass & ".JSN"), {"{FeatureType:""Point"",FeatureStyling:""Black,0""},", "["}.
            Concat(sFields.Select(Function(s) "{FieldName:""" & s.Split(":"c)(0) & """,FieldType:""" & s.Split(":"c)(1) & """},")).Concat({"]"}))
    End Sub

    <Fact>
    Public Sub DXF_WrittenAndReadBack_LayersGeometryAndText()
        Dim d As String = NewFolder("dxf")
        Dim sJFL As String = WriteJFL(d, "Site",
            "{_FOID:""K1"",_CLASS:""Kerb"",_GEOM:""LINESTRING(100 200 1,110 200 1,120 210 1)""},",
            "{_FOID:""P1"",_CLASS:""Plot"",_GEOM:""POLYGON((0 0 0,10 0 0,10 10 0,0 0 0))""},",
            "{_FOID:""T1"",_CLASS:""TEXT"",_GEOM:""POINT(5 5 0)"",Text:""Hello""},")
        ' The DXF goes beside the JFL, so the read-back step below can find it.
        Dim sDXF As String = Path.Combine(d, "Site.DXF"), sErr As String = ""
        Assert.True(New JFLtoASCII().ConvertJFLtoDXF(sJFL, sDXF, sErr))

        ' plain import: class = layer, closed polyline = polygon, TEXT kept
        Dim sPlain As String = Path.Combine(d, "Plain.JFL")
        ' With no settings changed, each layer comes back as its class, in the order the records
        ' were written.
        Assert.True(New JFLtoASCII().ConvertDXFtoJFL(sDXF, sPlain, ""))
        Dim lPlain As List(Of String) = Recs(sPlain)
        Assert.Equal({"Kerb", "Plot", "TEXT"}, lPlain.Select(Function(s) F("_CLASS", s)))
        Assert.Equal("LINESTRING(100 200 1,110 200 1,120 210 1)", F("_GEOM", lPlain(0)))
        ' The polygon's last vertex equals its first, so the closed polyline comes back as a
        ' POLYGON rather than a LINESTRING.
        Assert.Equal("POLYGON((0 0 0,10 0 0,10 10 0,0 0 0))", F("_GEOM", lPlain(1)))
        Assert.Equal("Hello", F("Text", lPlain(2)))

        ' as frmMaster's ConvertDXFToJFL sets it up
        Dim o As New JFLtoASCII
        ' These three settings together are expected to do three things: drop the TEXT record,
        ' leaving two records; fold every class into CADLayer with a geometry suffix (Line for
        ' Kerb's linestring, Area for Plot's polygon); and keep the original layer name in a Layer
        ' field.
        o.SetConversionSetting("IGNOREDXFTEXT", "True")
        o.SetConversionSetting("SINGLECADLAYER", "True")
        o.SetConversionSetting("APPENDDXFGEOMTYPE", "True")
        Dim sCAD As String = Path.Combine(d, "CAD.JFL")
        Assert.True(o.ConvertDXFtoJFL(sDXF, sCAD, ""))
        Dim lCAD As List(Of String) = Recs(sCAD)
        Assert.Equal({"CADLayer_Line", "CADLayer_Area"}, lCAD.Select(Function(s) F("_CLASS", s)))
        Assert.Equal("Kerb", F("Layer", lCAD(0)))
    End Sub

    <Fact>
    Public Sub CSV_FormSpecColumns_ReadBack()
        Dim d As String = NewFolder("csv")
        ' Points the forms folder at this test's folder. The two import settings are blanked so
        ' whatever the desktop already holds cannot change the outcome. Dispose restores all
        ' three.
        SetConfig("DESKTOPFORMSFOLDER", Path.Combine(d, "Forms"))
        SetConfig("IMPORTCSVFEATURE", "")
        SetConfig("IMPORTCSVFOIDFIELD", "")
        ' The form lists Depth before Cover, and the expected CSV header follows that form order,
        ' not the record's Cover-then-Depth order.
        WriteForm(Path.Combine(d, "Forms"), "Manhole", "Depth:Numeric", "Cover:Text")
        Dim sJFL As String = WriteJFL(d, "Job",
            "{_FOID:""M1"",_CLASS:""Manhole"",_GEOM:""POINT(1 2 3)"",Cover:""Iron, heavy"",Depth:""1.5"",Extra:""x""},",
            "{_FOID:""G1"",_CLASS:""Gully"",_GEOM:""POINT(4 5 6)"",Note:""say ""hi""""},")
        Dim o As New JFLtoASCII, sErr As String = ""
        o.SetConversionSetting("EXPORTTOFORMSPEC", "True")
        Dim sCSV As String = Path.Combine(d, "Job.CSV")
        Assert.True(o.ConvertJFLtoCSV(sJFL, sCSV, False, False, False, sErr))
        Dim sLines() As String = File.ReadAllLines(sCSV)
        ' Every header name and every value is wrapped in double quotes.
        Assert.Equal("""_FOID"",""_CLASS"",""_GEOM"",""Depth"",""Cover"",""Note""", sLines(0))
        ' M1 has no Note, so its last cell is an empty quoted pair. The comma in "Iron, heavy"
        ' stays inside a single quoted cell.
        Assert.Equal("""M1"",""Manhole"",""POINT(1 2 3)"",""1.5"",""Iron, heavy"",""""", sLines(1))

        ' read back: quoted values keep their commas
        Dim sBack As String = Path.Combine(d, "Back.JFL")
        Assert.True(New JFLtoASCII().ConvertCSVtoJFL(sCSV, sBack, "Manual"))
        Assert.Equal("Iron, heavy", F("Cover", Recs(sBack)(0)))
    End Sub

    <Fact>
    Public Sub MIDMIF_WrittenInNationalGridAndReadBack()
        Dim d As String = NewFolder("mif")
        SetConfig("GPSPROJECTION", "OSGB")
        Dim sJFL As String = WriteJFL(d, "Areas",
            "{_FOID:""A1"",_CLASS:""Verge"",_GEOM:""POLYGON((0 0 0,10 0 0,10 10 0,0 0 0))"",Owner:""Council""},",
            "{_FOID:""L1"",_CLASS:""Kerb"",_GEOM:""LINESTRING(1 1 0,2 2 0)"",Owner:""""},")
        Dim sErr As String = ""
        ' The output argument is a folder; the files are named after the JFL, giving Areas.MIF and
        ' Areas.MID.
        Assert.True(New JFLtoASCII().ConvertJFLtoMIDMIF(sJFL, d, sErr))
        Dim sMIF As String = File.ReadAllText(Path.Combine(d, "Areas.MIF"))
        Assert.Contains("CoordSys Earth Projection 8, 79, ""m"", -2, 49, 0.9996012717, 400000, -100000", sMIF)
        ' In MIF, "Region 1" opens a region made of one polygon, which is the single ring of A1.
        Assert.Contains("Region 1", sMIF)

        Dim sBack As String = Path.Combine(d, "Back.JFL")
        ' The read-back starts from the .MID path. Both FOIDs must come back in file order with
        ' exact geometry; A1 keeps its Owner, and L1 has an empty one.
        Assert.True(New JFLtoASCII().ConvertMIDMIFtoJFL(Path.Combine(d, "Areas.MID"), sBack, ""))
        Dim lBack As List(Of String) = Recs(sBack)
        Assert.Equal({"A1", "L1"}, lBack.Select(Function(s) F("_FOID", s)))
        Assert.Equal("POLYGON((0 0 0,10 0 0,10 10 0,0 0 0))", F("_GEOM", lBack(0)))
        Assert.Equal("Council", F("Owner", lBack(0)))
        Assert.Equal("LINESTRING(1 1 0,2 2 0)", F("_GEOM", lBack(1)))
    End Sub

    <Fact>
    Public Sub SHP_ClassesWithFormsOnly_AndImportWithCompanyFOID()
        Dim d As String = NewFolder("shp")
        ' The forms folder holds only a Manhole form. With SKIPEXPORTIFNOFORM on, the Gully
        ' record, which has no form, is expected to be left out.
        SetConfig("DESKTOPFORMSFOLDER", Path.Combine(d, "Forms"))
        SetConfig("SKIPEXPORTIFNOFORM", "1")
        SetConfig("GPSPROJECTION", "OSGB")
        SetConfig("IMPORTCSVFOIDFIELD", "")
        SetConfig("SHPFEATUREFIELD", "")
        WriteForm(Path.Combine(d, "Forms"), "Manhole", "Depth:Numeric", "Cover:Text")
        Dim sJFL As String = WriteJFL(d, "Job",
            "{_FOID:""M1"",_CLASS:""Manhole"",_GEOM:""POINT(400000 300000 0)"",Depth:""1.5"",Cover:""Iron""},",
            "{_FOID:""M2"",_CLASS:""Manhole"",_GEOM:""POINT(400010 300010 0)"",Depth:"""",Cover:""Stone""},",
            "{_FOID:""G1"",_CLASS:""Gully"",_GEOM:""POINT(1 2 3)""},")
        Dim sOut As String = Path.Combine(d, "Export")
        ' The expected 2 matches the two Manhole records, M1 and M2. G1 produces no files.
        Assert.Equal(2, New JFLtoSHP().ConvertJFLtoSHP(sJFL, sOut, True))
        ' One shapefile set, named after the class, must appear in the folder. Ordinal sorting
        ' keeps the comparison independent of culture.
        Assert.Equal({"Manhole.DBF", "Manhole.PRJ", "Manhole.SHP", "Manhole.SHX"}, Directory.GetFiles(sOut).Select(AddressOf Path.GetFileName).OrderBy(Function(s) s, StringComparer.Ordinal))

        ' as frmMaster's ConvertSHPToJFL with a forced company name
        Dim o As New JFLtoSHP
        ' The setting name is used exactly as the converter spells it. With the company name set,
        ' each imported FOID is expected to gain that name plus a hyphen as a prefix, so M1
        ' becomes <company>-M1.
        o.SetSetting("DUPLICATEFOIDONIMOPRT", "True")
        o.SetSetting("COMPANYNAME", "Acme")
        Dim sBack As String = Path.Combine(d, "Back.JFL")
        Assert.True(o.ConvertSHPtoJFL(Path.Combine(sOut, "Manhole.SHP"), sBack, ""))
        Dim lBack As List(Of String) = Recs(sBack)
        Assert.Equal({"Acme-M1", "Acme-M2"}, lBack.Select(Function(s) F("_FOID", s)))
        Assert.Equal("Manhole", F("_CLASS", lBack(0)))
        Assert.Equal("POINT(400000 300000 0)", F("_GEOM", lBack(0)))
        ' Depth is compared as a parsed invariant-culture number, so the test does not pin down
        ' how the numeric DBF value is formatted as text.
        Assert.Equal(1.5, Double.Parse(F("Depth", lBack(0)), Globalization.CultureInfo.InvariantCulture))
        ' M2's empty Depth must not stop its record from importing; its Cover still comes back.
        Assert.Equal("Stone", F("Cover", lBack(1)))
    End Sub

    <Fact>
    Public Sub KMZ_And_GeoJSON_InWGS84FromITM()
        Dim d As String = NewFolder("kml")
        ' 600000 750000 is the ITM false origin, which lies at 53.5 N, 8 W. The KML point is
        ' therefore expected at exactly those values to 6 decimals.
        SetConfig("GPSCOORDSYS", "Integrated Ireland ITM")
        ' the ring is clockwise; RFC 7946 wants the outer ring counterclockwise
        Dim sJFL As String = WriteJFL(d, "Job",
            "{_FOID:""P1"",_CLASS:""Post"",_GEOM:""POINT(600000 750000 0)"",Colour:""Red & Blue""},",
            "{_FOID:""A1"",_CLASS:""Field"",_GEOM:""POLYGON((600000 750000 0,600000 750100 0,600100 750100 0,600000 750000 0))""},")
        Dim sKMZ As String = Path.Combine(d, "Job.KMZ"), sErr As String = ""
        ' A KMZ is a zip archive, and the KML sits inside it as doc.kml.
        Assert.True(New JFLtoASCII().ConvertJFLtoKML(sJFL, sKMZ, sErr))
        Dim oKML As XDocument
        Using oZip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(sKMZ), ms As New MemoryStream
            oZip("doc.kml").Extract(ms)
            ' The stream must be rewound after Extract, otherwise XDocument.Load would start
            ' reading at the end of the data.
            ms.Position = 0
            oKML = XDocument.Load(ms)
        End Using
        Dim k As XNamespace = "http://www.opengis.net/kml/2.2"
        ' KML coordinates are written longitude, latitude, so element 0 is the longitude.
        Dim sLngLat() As String = oKML.Descendants(k + "Point").Single.Value.Split(","c)
        Assert.Equal(-8.0, Double.Parse(sLngLat(0), Globalization.CultureInfo.InvariantCulture), 6)
        Assert.Equal(53.5, Double.Parse(sLngLat(1), Globalization.CultureInfo.InvariantCulture), 6)
        ' The ampersand has to be escaped in the XML, and reading Value through XDocument returns
        ' the unescaped text.
        Assert.Equal("Red & Blue", oKML.Descendants(k + "Data").First(Function(e) e.@name = "Colour").Value)

        Dim sGeoJSON As String = Path.Combine(d, "Job.geoJSON")
        Call New JFLtoASCII().ConvertJFLtogeoJSON(sJFL, sGeoJSON)
        Dim sText As String = File.ReadAllText(sGeoJSON)
        Assert.StartsWith("{""type"":""FeatureCollection""", sText)
        ' Only a polygon's coordinates open with three brackets. A Point's open with one, so this
        ' match skips P1 and lands on A1's ring.
        Dim sRing As String = sText.Substring(sText.IndexOf("""coordinates"":[[["))
        ' Splitting `"coordinates":[[[x,y,z],[x,y,z]` on "[" gives a prefix and two empty pieces,
        ' then one piece per vertex. Skip(3).Take(2) therefore picks the first two vertices and
        ' reads the longitude of each.
        Dim dLngs() As Double = sRing.Split("["c).Skip(3).Take(2).Select(Function(s) Double.Parse(s.Split(","c)(0), Globalization.CultureInfo.InvariantCulture)).ToArray
        ' The source ring runs north first, from 750000 to 750100. Once reversed it runs from
        ' 600000 750000 to 600100 750100, so the second longitude must be greater than the first.
        Assert.True(dLngs(1) > dLngs(0), "the outer ring goes east first, i.e. counterclockwise")
    End Sub

    <Fact>
    Public Sub QuickNationalGrid_HelmertWithoutGridFile_AndRoundTrip()
        ' the OS worked example point; WGS84 as PROJ gives it through the OSGB36 Helmert (cs2cs EPSG:27700 EPSG:4326)
        Dim oJTA As New JFLtoASCII
        ' The result holds longitude in X and latitude in Y, both in degrees.
        Dim p As pelritoMaths.dPT3d = oJTA.quickENtoLatLng(New pelritoMaths.dPT3d(651409.903, 313177.27, 0))
        Assert.Equal(1.71605, p.X, 5)
        Assert.Equal(52.65798, p.Y, 5)
        Dim q As pelritoMaths.dPT3d = oJTA.quickLatLngtoEN(p)
        ' The round trip must come back to the same easting and northing at 2 decimal places,
        ' which is within 0.005 m.
        Assert.Equal(651409.903, q.X, 2)
        Assert.Equal(313177.27, q.Y, 2)
    End Sub

    <Fact>
    Public Sub JobStatus_RequestAndInstructionSheetsIntoOneJob()
        Dim d As String = NewFolder("status")
        ' The third row has an empty task and is expected to add no record, because the whole file
        ' ends up with just two records.
        File.WriteAllLines(Path.Combine(d, "request sheet.txt"), {"Task" & vbTab & "fieldUser" & vbTab & "Start Date", "T7" & vbTab & "bob" & vbTab & "01-Feb-2024", "" & vbTab & "x"})
        File.WriteAllLines(Path.Combine(d, "chm instruction sheet.txt"), {"Site" & vbTab & "Depot", "EndDate" & vbTab & "05-Feb-2024"})
        Dim sJFL As String = Path.Combine(d, "Upload.JFL")
        ' Both calls write into the same JFL. The second call adds the instruction sheet's record
        ' after the request sheet's one instead of replacing the file.
        Call New JFLtoASCII().ConvertTXTtoJobStatusJFL(Path.Combine(d, "request sheet.txt"), sJFL, "Acme", "Book-42")
        Call New JFLtoASCII().ConvertTXTtoCHMJobStatusJFL(Path.Combine(d, "chm instruction sheet.txt"), sJFL, "Acme", "Book-42")
        Dim sLines() As String = File.ReadAllLines(sJFL)
        Assert.Equal("Acme", F("Company", sLines(0)))
        Dim lRecs As List(Of String) = Recs(sJFL)
        ' A request-sheet record's TaskName is the task, a hyphen, then the book name
        ' (T7-Book-42). The instruction sheet's record uses the book name alone.
        Assert.Equal({"T7-Book-42", "Book-42"}, lRecs.Select(Function(s) F("TaskName", s)))
        Assert.Equal("JobStatus", F("_CLASS", lRecs(0)))
        Assert.Equal("bob", F("fieldUser", lRecs(0)))
        ' Each key/value row of the instruction sheet becomes key=value followed by "+", and the
        ' pairs are kept in row order.
        Assert.Equal("Site=Depot+EndDate=05-Feb-2024+", F("JobSettings", lRecs(1)))
    End Sub

End Class
