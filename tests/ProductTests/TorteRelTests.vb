Imports pelrito

''' <summary>
''' torteRel (004): at start it commits the records of the JFL files in &lt;Daldarix&gt;\TransferQueue\inboxExternal to
''' the databases that &lt;DesktopData&gt;\K-Sources.TXT lists, here one SQLite (SpatiaLite) database, then closes.
''' HOME is the test's folder, so the Daldarix folder is &lt;home&gt;\Daldarix.
''' </summary>
Public Class TorteRelTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder. Its Daldarix
    ''' subfolder is what the program finds under HOME.
    ''' </summary>
    Private ReadOnly _sDaldarix As String = Path.Combine(NewFolder("torteRel"), "Daldarix")
    Private ReadOnly _sJFL As String = Path.Combine(_sDaldarix, "TransferQueue", "inboxExternal", "job.JFL")
    ''' <summary>
    ''' _db opens the same SQLite file that Commit's K-Sources.TXT points the program at. Tests
    ''' create tables through it before a run and query the results after it.
    ''' </summary>
    Private ReadOnly _db As pelritoDBaccess

    Public Sub New()
        Directory.CreateDirectory(Path.GetDirectoryName(_sJFL))
        Directory.CreateDirectory(Path.Combine(_sDaldarix, "DesktopData", "GIS"))
        _db = New pelritoDBaccess(Path.Combine(_sDaldarix, "DesktopData", "GIS", "Assets.sqlite"))
    End Sub

    ''' <summary>Writes K-Sources.TXT (one source a class, "Class=SOURCEGEOMETRY", table named as the class) and the
    ''' JFL, then starts the built program as its user does (no argument).</summary>
    Private Sub Commit(ssSources() As String, ParamArray ssRecords() As String)
        ' Each "Class=geometry" entry becomes one source line. The part before = is both CLASS and
        ' SOURCETABLE, and the part after is SOURCEGEOMETRY. For example, "Posts=E,N" gives table
        ' Posts with geometry E,N, and "Trees=" gives an empty geometry.
        File.WriteAllLines(Path.Combine(_sDaldarix, "DesktopData", "K-Sources.TXT"), ssSources.Select(Function(s) _
            "{CLASS:""" & s.Split("="c)(0) & """,SOURCETYPE:""SQLITE"",SOURCEFILE:""<DESKTOPDATA>\GIS\Assets.sqlite"",SOURCETABLE:""" &
            s.Split("="c)(0) & """,SOURCEFOID:""FOID"",SOURCEGEOMETRY:""" & s.Split("="c)(1) & """},"))
        File.WriteAllLines(_sJFL, ssRecords)
        ' The argument is empty, so RunProgram passes no argument, and HOME is the parent of
        ' Daldarix. The exit code must be 0 even in a run where a row fails.
        Assert.Equal(0, RunProgram(ProgramPath("004_torteRel", "torteRel"), "", Path.GetDirectoryName(_sDaldarix)))
    End Sub

    <Fact>
    Public Sub Start_CommitsTheInboxRecordsAndRemovesTheJFL_KeepsItWhenARowFails()
        ' The bracketed column name has a space, so the record's field "Crown Width" must map to
        ' it as written.
        _db.SimpleQuery("CREATE TABLE Trees (FOID TEXT, Species TEXT, [Crown Width] TEXT, geom BLOB)")
        Commit({"Trees=AsText(geom)"},
               "{NAME:""Job 1"",USER:""ann""},",
               "{_FOID:""T1"",_CLASS:""Trees"",_GEOM:""POINT(100.5 200.25 3)"",_EDITTED:""Y"",Species:""OAK|Oak tree"",Crown Width:""12""},")

        ' A code|desc value keeps its code, a field name with a space is a column; the 3D point goes in as 2D.
        Assert.Equal("FOID:T1" & vbTab & "Species:OAK" & vbTab & "Crown Width:12" & vbTab & "g:POINT(100.5 200.25)",
                     _db.Query("SELECT FOID, Species, [Crown Width], AsText(geom) AS g FROM Trees"))
        ' After every row commits, the JFL is gone, so the next start has nothing to commit again.
        Assert.False(File.Exists(_sJFL))

        ' A row that fails to commit (Trees has no column Height) keeps the JFL for the next run.
        Commit({"Trees=AsText(geom)"}, "{_FOID:""T2"",_CLASS:""Trees"",_EDITTED:""Y"",Height:""3""},")
        ' The second Commit rewrites the same JFL path with one row that cannot be written. The
        ' file stays, so the row is tried again on the next start.
        Assert.True(File.Exists(_sJFL))
    End Sub

    <Fact>
    Public Sub GeometryGoesToXYColumns_RawWkt_OrSpatiaLite()
        ' One table per way of storing geometry: separate X and Y columns, WKT text in a plain
        ' column, and a SpatiaLite blob read back with AsText.
        _db.SimpleQuery("CREATE TABLE Posts (FOID TEXT, E REAL, N REAL)")
        _db.SimpleQuery("CREATE TABLE Cables (FOID TEXT, Shape TEXT)")
        _db.SimpleQuery("CREATE TABLE Areas (FOID TEXT, geom BLOB)")
        Commit({"Posts=E,N", "Cables=Shape", "Areas=AsText(geom)"},
               "{_FOID:""P1"",_CLASS:""Posts"",_GEOM:""POINT(10.25 20.5 1)"",_EDITTED:""Y""},",
               "{_FOID:""C1"",_CLASS:""Cables"",_GEOM:""LINESTRING(0 0 1,5 5 1)"",_EDITTED:""Y""},",
               "{_FOID:""A1"",_CLASS:""Areas"",_GEOM:""POLYGON((0 0 0,10 0 0,10 10 0))"",_EDITTED:""Y""},")

        ' "E,N" splits the point into the E and N columns and drops its Z of 1.
        Assert.Equal("FOID:P1" & vbTab & "E:10.25" & vbTab & "N:20.5", _db.Query("SELECT * FROM Posts"))
        ' A plain text column takes the WKT exactly as given, Z values included.
        Assert.Equal("FOID:C1" & vbTab & "Shape:LINESTRING(0 0 1,5 5 1)", _db.Query("SELECT * FROM Cables"))
        ' The ring is closed before it is written.
        Assert.Equal("g:POLYGON((0 0, 10 0, 10 10, 0 0))", _db.Query("SELECT AsText(geom) AS g FROM Areas"))
    End Sub

    <Fact>
    Public Sub OnlyEditedRecordsAreCommitted_ReadOnlyFieldsSkipped()
        ' SKIPREADONLYFIELDS goes together with the Trees form below, which marks Planted as
        ' ReadOnly.
        File.WriteAllText(Path.Combine(_sDaldarix, "settings.txt"), "SKIPREADONLYFIELDS=1")
        Directory.CreateDirectory(Path.Combine(_sDaldarix, "Forms"))
        File.WriteAllLines(Path.Combine(_sDaldarix, "Forms", "Trees.JSN"), {"{FieldName:""Species""},", "{FieldName:""Planted"",ReadOnly:""True""},"})
        _db.SimpleQuery("CREATE TABLE Trees (FOID TEXT, Species TEXT, Planted TEXT)")
        ' T1 is marked _EDITTED, T2 carries only a CaptureDate, and T3 carries neither.
        Commit({"Trees="},
               "{_FOID:""T1"",_CLASS:""Trees"",_EDITTED:""Y"",Species:""Ash"",Planted:""2001""},",
               "{_FOID:""T2"",_CLASS:""Trees"",CaptureDate:""01/02/2024"",Species:""Elm"",Planted:""2002""},",
               "{_FOID:""T3"",_CLASS:""Trees"",Species:""Oak"",Planted:""2003""},")

        ' T1 and T2 are committed but T3 is not, so a CaptureDate admits a record as _EDITTED
        ' does. Planted stays empty in both committed rows because the form marks it ReadOnly.
        Assert.Equal("FOID:T1" & vbTab & "Species:Ash" & vbTab & "Planted:" & Environment.NewLine &
                     "FOID:T2" & vbTab & "Species:Elm" & vbTab & "Planted:",
                     _db.Query("SELECT * FROM Trees ORDER BY FOID"))
    End Sub

    <Fact>
    Public Sub Pritetor_JoinsSiteIDs_FilesPhotosBySite_CopiesTheQGISProject()
        Dim sQGIS As String = Path.Combine(Path.GetDirectoryName(_sDaldarix), "QGIS")
        Dim sLibrary As String = Path.Combine(_sDaldarix, "DesktopData", "ImageLibrary")
        ' The company setting switches on the site handling checked below. COPYQGISPROJECT names
        ' the folder the project is copied to.
        File.WriteAllLines(Path.Combine(_sDaldarix, "settings.txt"), {"COMPANY=PRITETOR", "COPYQGISPROJECT=" & sQGIS})
        Directory.CreateDirectory(sLibrary)
        File.WriteAllText(Path.Combine(sLibrary, "p0.JPG"), "jpg")
        _db.SimpleQuery("CREATE TABLE Inspection (FOID TEXT, SiteFOID TEXT, SiteID INTEGER)")
        _db.SimpleQuery("CREATE TABLE tblSite (FOID TEXT, SiteID INTEGER)")
        _db.SimpleQuery("INSERT INTO tblSite VALUES ('S1', 42)")
        _db.SimpleQuery("CREATE TABLE Photos (FOID TEXT, FilePath TEXT, SiteID INTEGER, RangerArea TEXT)")
        _db.SimpleQuery("CREATE TABLE tblImages (FOID TEXT, FilePath TEXT, SiteID INTEGER, RangerArea TEXT)")
        _db.SimpleQuery("INSERT INTO tblImages VALUES ('F7', 'p0.JPG', 42, 'North')")
        ' Only Inspection I1 is committed, and it carries the site's FOID S1 rather than its
        ' SiteID. The photo row F7 is already in tblImages.
        Commit({"Inspection=", "Photos="}, "{_FOID:""I1"",_CLASS:""Inspection"",_EDITTED:""Y"",SiteFOID:""S1""},")

        ' SiteID 42 is taken from the tblSite row whose FOID is S1.
        Assert.Equal("SiteID:42", _db.Query("SELECT SiteID FROM Inspection WHERE FOID='I1'"))
        ' The photo moves into a folder named by its RangerArea (North) and is renamed
        ' SiteID-FOID, so p0.JPG becomes 42-F7.JPG.
        Assert.True(File.Exists(Path.Combine(sLibrary, "North", "42-F7.JPG")))
        Assert.False(File.Exists(Path.Combine(sLibrary, "p0.JPG")))
        ' tblImages' FilePath follows the move, so the row points at the renamed file.
        Assert.EndsWith("42-F7.JPG", _db.Query("SELECT FilePath FROM tblImages"))
        ' The copied project holds the GIS folder, database included.
        Assert.True(File.Exists(Path.Combine(sQGIS, "GIS", "Assets.sqlite")))
    End Sub

End Class
