''' <summary>
''' 008's portal jobs against the PostGIS asset store .ci/servers.sh starts (127.0.0.1:5433, kportal), each run by the
''' built console from an action line. A company of its own each test: HOME\Daldarix\&lt;Co&gt; DaldaRix is its root, with
''' the store's connection file and the company's settings.txt; its assets are pushed by the console.
''' </summary>
Public Class ConsolePortalTests

    ''' <summary>
    ''' Each test gets its own company code: "T" plus the first 8 hex digits of a new GUID, in upper
    ''' case (for example "T3F9A0C12"). xUnit builds a new instance for every test, so each test's
    ''' rows in the shared store, and foids such as "T3F9A0C12G1", stay apart from those of other
    ''' tests and earlier runs.
    ''' </summary>
    Private ReadOnly _sCo As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpper
    Private ReadOnly _sHome As String = NewHome("portal")
    ''' <summary>
    ''' Instance field initialisers run in declaration order, so _sRoot and _sOutbox can build on
    ''' _sHome and _sCo declared above them.
    ''' </summary>
    Private ReadOnly _sRoot As String = Path.Combine(_sHome, "Daldarix", _sCo & " DaldaRix")
    Private ReadOnly _sOutbox As String = Path.Combine(_sRoot, "TransferQueue", "outbox")

    Public Sub New()
        ' Creating Cache also creates the company root above it. Task writes its .TSK files into
        ' Cache without creating the folder, so this must run before any task is queued.
        Directory.CreateDirectory(Path.Combine(_sRoot, "Cache"))
        ' Holds host, port, database and user as the semicolon-separated fields of the same server
        ' that the Npgsql connection strings below open directly.
        File.WriteAllText(Path.Combine(_sRoot, "KportalHostedPostGIS.postgisconnection"), "127.0.0.1;5433;kportal;postgres;;0")
    End Sub

    Private Sub Run(sVerb As String, ParamArray sFields() As String)
        ' Builds the action line from its fields: Run("PeformWebRequestTasks", root, outbox,
        ' "PortalUser=cy") gives "K-T3F9A0C12 | PeformWebRequestTasks | root | outbox |
        ' PortalUser=cy". An empty last field still adds a trailing " | ".
        RunConsole(_sHome, String.Join(" | ", {"K-" & _sCo, sVerb}.Concat(sFields)))
    End Sub

    ''' <summary>The console pushes a job of these records into the store.</summary>
    Private Sub Push(ParamArray sRecords() As String)
        Directory.CreateDirectory(Path.Combine(_sRoot, "TransferQueue", "Inbox"))
        ' The job file is a header line (NAME, USER, PROJECT) followed by the given records. The
        ' name is always Job1, so each test pushes only once.
        File.WriteAllLines(Path.Combine(_sRoot, "TransferQueue", "Inbox", "Job1.JFL"), {"{NAME:""Job1"",USER:""cy"",PROJECT:""P1""},"}.Concat(sRecords))
        Run("PushAllAllNewFilesIntoPostGIS", _sRoot)
        ' The job has to land in pushed before the test goes on, so a failed push stops the test
        ' here instead of surfacing later as missing assets.
        Assert.True(File.Exists(Path.Combine(_sRoot, "TransferQueue", "pushed", "Job1.JFL")))
    End Sub

    Private Sub Task(sName As String, sTask As String)
        ' The file name is the task's name; after a run the tests look for the same name under
        ' Cache\Completed.
        File.WriteAllText(Path.Combine(_sRoot, "Cache", sName & ".TSK"), sTask)
    End Sub

    Private Function Dragdrop(sName As String) As String
        ' Uploads named in tasks are placed in this folder under the home, and the tasks give them
        ' by bare file name.
        Directory.CreateDirectory(Path.Combine(_sHome, "dragdrop"))
        Return Path.Combine(_sHome, "dragdrop", sName)
    End Function

    Private Shared Function Recs(sJFL As String) As String()
        ' Keeps only the lines for which F gives a non-empty _CLASS. The header lines written here
        ' have no _CLASS, so index 0 of the result is the first record.
        Return File.ReadAllLines(sJFL).Where(Function(s) F("_CLASS", s) <> "").ToArray
    End Function

    <Fact>
    Public Sub WebRequestTasks_AssignAClassToTwoUsers_AnalyseAnUpload()
        ' Two Gullies and one Kerb: an assignment by the class Gully must pick G1 and G2 and leave
        ' K1 out.
        Push("{_FOID:""" & _sCo & "G1"",_CLASS:""Gully"",_GEOM:""POINT(-0.1 51.5 1)"",Depth:""1.5""},",
             "{_FOID:""" & _sCo & "G2"",_CLASS:""Gully"",_GEOM:""POINT(-0.2 51.6 2)"",Depth:""2""},",
             "{_FOID:""" & _sCo & "K1"",_CLASS:""Kerb"",_GEOM:""LINESTRING(-0.1 51.5,-0.2 51.6)""},")
        ' Task fields: job name Gullies, class Gully, the users ann and bob joined by "|", then
        ' the job description. Each user gets a Gullies.JFL whose header carries these values.
        Task("a", "ASSIGNMENTBYQUERY,Gullies,Gully,,ann|bob,Check the gullies,,,,,")
        File.WriteAllLines(Dragdrop("levels.CSV"), {"_FOID,_CLASS,X,Y,Z,Note", "L1,Level,10,20,3,a", "L2,Level,30,40,5,b"})
        Task("b", "ANALUPLOAD,levels.CSV")
        ' missing.CSV is never written, and outside.CSV sits in the home, reachable only through
        ' "..\". Neither may add a file to Analyser, which is why the count of two is asserted
        ' below.
        Task("c", "ANALUPLOAD,missing.CSV")
        File.WriteAllLines(Path.Combine(_sHome, "outside.CSV"), {"_FOID,_CLASS,X,Y,Z,Note", "O1,Level,1,2,3,o"})
        Task("g", "ANALUPLOAD,..\outside.CSV")
        ' a lat/long company: a valve the store holds in grid numbers, an ad hoc query, a plan task with no uploads
        File.WriteAllText(Path.Combine(_sRoot, "settings.txt"), "SRID=4326")
        ' The valve goes straight into the store in grid numbers (SRID 27700), bypassing the push,
        ' so the run has to turn it into the company's SRID 4326 set just above.
        Using c As New Npgsql.NpgsqlConnection("Host=127.0.0.1;Port=5433;Database=kportal;Username=postgres"), cmd As New Npgsql.NpgsqlCommand(
            "INSERT INTO kglobal.tblasset (foid, company, featclass, geom, json) VALUES (@co || 'V1', @co, 'Valve', ST_GeomFromText('POINT(530000 180000)', 27700), '{}')", c)
            ' The one parameter fills both the foid prefix and the company column, so the valve
            ' belongs to this test's company.
            cmd.Parameters.AddWithValue("co", _sCo)
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
        Task("d", "ASSIGNMENTBYQUERY,Valves,Valve,,cy,,,,,,")
        ' An ad hoc query whose <TABLE> is filled in by the console. ORDER BY foid fixes the order
        ' G1, G2, which lets the Adhoc.JFL check compare without sorting.
        Task("e", "ASSIGNMENTBYQUERY,Adhoc," & _sCo & "/Gully/ALIGNMENT:Route,ADHOC|SELECT foid FROM <TABLE> WHERE company='" & _sCo & "' AND featclass='Gully' ORDER BY foid,cy,,,,,,")
        ' Field 8 (counting from zero), where the upload tasks name their file, is empty here, yet
        ' the task must still complete.
        Task("f", "ASSIGNMENTBYQUERY,Plans,PDFs,,cy,,,,,,")

        ' One run handles every .TSK in Cache; the last field names cy as the portal user.
        Run("PeformWebRequestTasks", _sRoot, _sOutbox, "PortalUser=cy")

        ' the class's assets, for the first user and a copy for the second
        For Each sUser In {"ann", "bob"}
            Dim sJFL As String = Path.Combine(_sOutbox, sUser, "Gullies.JFL")
            Dim sHeader As String = File.ReadAllLines(sJFL)(0)
            Assert.Equal({sUser, "Check the gullies"}, {F("User", sHeader), F("JobDesc", sHeader)})
            ' Sorted ordinally so the checks do not depend on the order the console writes
            ' records; "…G1" sorts before "…G2".
            Dim sRecs() As String = Recs(sJFL).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray
            Assert.Equal({_sCo & "G1", _sCo & "G2"}, sRecs.Select(Function(s) F("_FOID", s)))
            Assert.Equal({"1.5", "2"}, sRecs.Select(Function(s) F("Depth", s)))
        Next
        ' A finished task's file is moved to Cache\Completed.
        Assert.True(File.Exists(Path.Combine(_sRoot, "Cache", "Completed", "a.TSK")))
        ' the upload's records and their summary table
        Dim sAnal() As String = Recs(Path.Combine(_sOutbox, "Analyser", "levels.JFL"))
        ' The CSV's X, Y, Z columns (10, 20, 3) become POINT(10 20 3), and the other columns stay
        ' as fields. sAnal(1) is L2, whose Note is b.
        Assert.Equal({"L1", "POINT(10 20 3)", "b"}, {F("_FOID", sAnal(0)), F("_GEOM", sAnal(0)), F("Note", sAnal(1))})
        Dim sSummary As String = File.ReadAllText(Path.Combine(_sOutbox, "Analyser", "levels.TXT"))
        Assert.Contains("L2", sSummary)
        ' Only levels.JFL and levels.TXT: neither the missing file nor the name leading out of the
        ' drop folder produced any output.
        Assert.Equal(2, Directory.GetFiles(Path.Combine(_sOutbox, "Analyser")).Length)   ' a name leading out of the drop folder is not read
        ' Only the leading digits of the longitude from grid point 530000 180000 are checked, so
        ' rounding further along does not break the test.
        Assert.StartsWith("POINT(-0.12835394", F("_GEOM", Recs(Path.Combine(_sOutbox, "cy", "Valves.JFL")).Single))
        Assert.Equal({_sCo & "G1", _sCo & "G2"}, Recs(Path.Combine(_sOutbox, "cy", "Adhoc.JFL")).Select(Function(s) F("_FOID", s)))
        Assert.True(File.Exists(Path.Combine(_sRoot, "Cache", "Completed", "f.TSK")))
    End Sub

    <Fact>
    Public Sub UploadTasks_EachFileTypeBecomesTheUsersJob()
        File.WriteAllLines(Dragdrop("pts.CSV"), {"_FOID,_CLASS,X,Y,Note", "C1,Post,1,2,a", "C2,Post,3,4,b"})
        Dim sSiteJFL As String = Path.Combine(NewFolder("upl"), "Site.JFL"), sErr As String = ""
        File.WriteAllLines(sSiteJFL, {"{_FOID:""K1"",_CLASS:""Kerb"",_GEOM:""LINESTRING(100 200 1,110 200 1)""},", "{_FOID:""K2"",_CLASS:""Wall"",_GEOM:""LINESTRING(0 0 0,5 5 0,9 9 0)""},"})
        Assert.True(New pelrito.JFLtoASCII().ConvertJFLtoDXF(sSiteJFL, Dragdrop("site.DXF"), sErr))
        ' The XML's &amp; must come out as a plain & in the breed field, and each Animals element
        ' becomes one record.
        File.WriteAllText(Dragdrop("H1-T2.XML"), "<HPXML><Animals><animal-tag-no>NL123</animal-tag-no><sex>F</sex><breed>Angus &amp; Hereford</breed></Animals>" &
                          "<Animals><animal-tag-no>NL456</animal-tag-no><sex>M</sex></Animals></HPXML>")
        Using bmp As New Drawing.Bitmap(40, 20)
            bmp.Save(Dragdrop("plan.JPG"), Drawing.Imaging.ImageFormat.Jpeg)
        End Using
        ' This JFL has its own header (NAME "Old"), yet the uploaded job's header must carry the
        ' task's name, UpJFL.
        File.WriteAllLines(Dragdrop("own.JFL"), {"{NAME:""Old""},", "{_FOID:""J1"",_CLASS:""Tree"",_GEOM:""POINT(1 1)""},", "{_FOID:""J2"",_CLASS:""Tree"",_GEOM:""POINT(2 2)""},"})
        ' Both JFLs in the zip are merged into the one UpZIP job.
        Using z As New Ionic.Zip.ZipFile
            z.AddEntry("a.JFL", "{_FOID:""Z1"",_CLASS:""Sign"",_GEOM:""POINT(1 1)"",Text:""Stop""}," & vbCrLf)
            z.AddEntry("b.JFL", "{_FOID:""Z2"",_CLASS:""Sign"",_GEOM:""POINT(2 2)"",Text:""Slow""}," & vbCrLf)
            z.Save(Dragdrop("signs.ZIP"))
        End Using
        For Each sFile In {"pts.CSV", "site.DXF", "H1-T2.XML", "plan.JPG", "own.JFL", "signs.ZIP"}
            ' The job is named from the extension without its dot: ".CSV" gives "UpCSV".
            Dim sJob As String = "Up" & Path.GetExtension(sFile).Substring(1)
            Task(sJob, "ASSIGNMENTBYQUERY," & sJob & ",Uploads,,ann,From " & sFile & ",,," & sFile & ",,")
        Next

        ' The empty last field means this run names no portal user.
        Run("PeformWebRequestTasks", _sRoot, _sOutbox, "")

        Dim sAnn As String = Path.Combine(_sOutbox, "ann")
        For Each sJob In {"UpCSV", "UpDXF", "UpXML", "UpJPG", "UpJFL", "UpZIP"}
            Dim sHeader As String = File.ReadAllLines(Path.Combine(sAnn, sJob & ".JFL"))(0)
            Assert.Equal({sJob, "ann", _sCo}, {F("Name", sHeader), F("User", sHeader), F("Company", sHeader)})
        Next
        Assert.Equal({"C1 Post POINT(1 2 0) a", "C2 Post POINT(3 4 0) b"}, Recs(Path.Combine(sAnn, "UpCSV.JFL")).Select(Function(s) F("_FOID", s) & " " & F("_CLASS", s) & " " & F("_GEOM", s) & " " & F("Note", s)))
        Assert.Equal({"LINESTRING(100 200 1,110 200 1)", "LINESTRING(0 0 0,5 5 0,9 9 0)"}, Recs(Path.Combine(sAnn, "UpDXF.JFL")).Select(Function(s) F("_GEOM", s)))
        Assert.Equal({"NL 123 F", "NL 456 M"}, Recs(Path.Combine(sAnn, "UpXML.JFL")).Select(Function(s) F("Tag", s) & " " & F("sex", s)))
        Assert.Equal("Angus & Hereford", F("breed", Recs(Path.Combine(sAnn, "UpXML.JFL"))(0)))
        ' a picture becomes a plan job: a JobStatus record, the picture and its index zipped beside it
        Assert.Equal("JobStatus", F("_CLASS", Recs(Path.Combine(sAnn, "UpJPG.JFL")).Single))
        Assert.Equal({"Index.INX", "plan.JPG"}, ZipEntries(Path.Combine(sAnn, "UpJPG-UpJPG.ZIP")))
        ' The index line is read from the drop folder, beside the picture.
        Assert.Equal("plan.JPG,740000,700046.78,740066.22,700000", File.ReadAllText(Dragdrop("Index.INX")).Trim)
        Assert.Equal({"J1", "J2"}, Recs(Path.Combine(sAnn, "UpJFL.JFL")).Select(Function(s) F("_FOID", s)))
        ' Zip entry order is not fixed, so the values are sorted descending: "Stop" comes before
        ' "Slow" because 't' sorts after 'l'.
        Assert.Equal({"Stop", "Slow"}, Recs(Path.Combine(sAnn, "UpZIP.JFL")).Select(Function(s) F("Text", s)).OrderByDescending(Function(s) s))
    End Sub

    <Fact>
    Public Sub RefreshedJobs_AssetsBuriedBelowTheMXDots_BackgroundMapOfAJob()
        ' The company's SRID is written before the run, so pushes and refreshes both use grid
        ' numbers.
        File.WriteAllText(Path.Combine(_sRoot, "settings.txt"), "SRID=27700")
        ' the company's SRID: pushed and read in grid numbers
        Push("{_FOID:""" & _sCo & "A"",_CLASS:""Gully"",_GEOM:""POINT(563660 198220)""},",
             "{_FOID:""" & _sCo & "B"",_CLASS:""Gully"",_GEOM:""POINT(563600 198150)""},",
             "{_FOID:""" & _sCo & "C"",_CLASS:""Valve"",_GEOM:""POINT(563700 198300)""},")
        ' the sea-bed dots: grid numbers with no SRID, their depth in Z
        Using c As New Npgsql.NpgsqlConnection("Host=127.0.0.1;Port=5433;Database=kportal;Username=postgres"), cmd As New Npgsql.NpgsqlCommand(
            "INSERT INTO kglobal.tblasset (foid, company, featclass, geom, json) VALUES (@co || 'M1', @co, 'MX', ST_GeomFromText('POINT(563662 198222)', 0), '{""Z"":""-10""}'), (@co || 'M2', @co, 'MX', ST_GeomFromText('POINT(563598 198148)', 0), '{""Z"":""-20""}')", c)
            cmd.Parameters.AddWithValue("co", _sCo)
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
        Dim sMap As String = Path.Combine(_sRoot, "bg", "Roads.JFL")
        Directory.CreateDirectory(Path.GetDirectoryName(sMap))
        ' Each road record carries a _STYLE, which reappears in Roads.GRP as the first part of its
        ' line.
        File.WriteAllLines(sMap, {"{_FOID:""R1"",_CLASS:""Road"",_GEOM:""LINESTRING(1 2,3 4)"",_STYLE:""Red,2""},", "{_FOID:""R2"",_CLASS:""Road"",_GEOM:""POINT(5 6)"",_STYLE:""Blue,1""},"})

        ' The three lines run in this order: the refresh, the 3D build over the assets pushed
        ' above, and the background map.
        ConsoleFileJobTests.RunTasks(_sHome, "K-" & _sCo & " | RefreshJFLS | " & _sRoot & " | " & _sOutbox & " | Gullies+Gully+ann,bob",
                                     "K-" & _sCo & " | Generate3DJFL | " & _sRoot & " | All",
                                     "K-TEST | BuildBackgroundMapFromJFL | " & sMap & " | " & Path.Combine(_sRoot, "bg", "Roads.zip"))

        ' the class's assets for each user, in grid numbers
        For Each sUser In {"ann", "bob"}
            Dim sRecs() As String = Recs(Path.Combine(_sOutbox, sUser, "Gullies.JFL")).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray
            Assert.Equal({_sCo & "A", _sCo & "B"}, sRecs.Select(Function(s) F("_FOID", s)))
            ' After the ordinal sort, sRecs(0) is A, pushed at 563660 198220.
            Assert.StartsWith("POINT(563660.0", F("_GEOM", sRecs(0)))
        Next
        ' each asset 2.2 below its nearest dot, one with no dot within 25 m dropped, the dots at their depth
        Dim s3D() As String = Recs(Path.Combine(_sRoot, "temp", "IIS3D.JFL"))
        Assert.Equal({_sCo & "A", _sCo & "B", _sCo & "M1", _sCo & "M2"}, s3D.Select(Function(s) F("_FOID", s)).OrderBy(Function(s) s, StringComparer.Ordinal))
        ' The depth is read from the last coordinate with trailing zeros and dot trimmed. A
        ' (563660 198220) lies about 2.83 m from M1 (depth -10) and gives -12.2; B lies about 2.83
        ' m from M2 (-20) and gives -22.2. The Valve C is about 86.8 m from M1, beyond 25 m, so it
        ' is dropped.
        Assert.Equal({"-12.2", "-22.2", "-10", "-20"}, s3D.OrderBy(Function(s) F("_FOID", s), StringComparer.Ordinal).Select(Function(s) F("_GEOM", s).TrimEnd(")"c).Split(" "c).Last.TrimEnd("0"c).TrimEnd("."c)))
        ' the job's map: its records with their styles, zipped
        Assert.Equal({"Roads.GRP", "Roads.LAY"}, ZipEntries(Path.Combine(_sRoot, "bg", "Roads.zip")))
        Using z As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(Path.Combine(_sRoot, "bg", "Roads.zip")), ms As New MemoryStream
            z("Roads.GRP").Extract(ms)
            ' The map's lines are split on either CRLF or LF so the check holds whichever line
            ' ending is written.
            Assert.Equal({"GRP,2,1,2,5,6", "Red,2,LINESTRING(1 2,3 4)", "Blue,1,POINT(5 6)"}, Text.Encoding.UTF8.GetString(ms.ToArray).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries))
        End Using
    End Sub

End Class
