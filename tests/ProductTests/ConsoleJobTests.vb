Imports Rebex.Daldarix

''' <summary>
''' 008's server and converter jobs run as the console's user runs them: the built console with one action line
''' "K-Account | Verb | field | ...", HOME a test folder holding the desktop settings (Daldarix\settings.txt), against
''' the servers .ci/servers.sh starts on 127.0.0.1 (FTP 2121 K-TEST/pass, PostGIS 5433 kportal, WMS 8090).
''' </summary>
Public Class ConsoleJobTests

    <Fact>
    Public Sub FtpJobs_MobileSendsDownloaded_AssignmentsUploaded_UserOutboxesPulled()
        Dim sHome As String = NewHome("ftp", "FTPSERVER=127.0.0.1", "FTPPORT=2121", "FTPPASSWORD=pass")
        Dim sRoot As String = NewFolder("ftp_root")
        ' Unique names keep this run's job and surveyor apart from anything already on the shared
        ' server.
        Dim sJob As String = Unique("J"), sUser As String = Unique("S")
        Dim oFTP As New pelritoIFTP
        oFTP.Configure("127.0.0.1", "K-TEST", "pass", 2121)
        Assert.True(oFTP.connect(True))
        ' The header's Company is Other, which the download is expected to replace.
        File.WriteAllText(sRoot & "/send.JFL", "{NAME:""" & sJob & """,Company:""Other""},")
        Assert.True(oFTP.SendToFTP(sRoot & "/send.JFL", "/MobileSends/" & sJob & ".JFL", True))

        ' a mobile send lands in the inbox for the account's company and leaves the server
        RunConsole(sHome, "K-TEST | FullDownload | " & sRoot & " | " & sJob)
        Dim sHeader As String = File.ReadAllLines(Path.Combine(sRoot, "TransferQueue", "Inbox", sJob & ".JFL"))(0)
        ' For the K-TEST account the company becomes TEST, and the old value moves to OLDCOMPANY.
        Assert.Equal({"TEST", "Other"}, {F("COMPANY", sHeader), F("OLDCOMPANY", sHeader)})
        Assert.DoesNotContain("/MobileSends/" & sJob & ".JFL", oFTP.GetFileList("/MobileSends"))

        ' an API assignment CSV (third column: the surveyor, lat/long points) becomes a job sent to the surveyor's FTP folder
        Directory.CreateDirectory(Path.Combine(sRoot, "Assignments"))
        ' Seven columns: FOID, class, surveyor, note, two empty columns, then the geometry given
        ' as latitude and then longitude.
        File.WriteAllLines(Path.Combine(sRoot, "Assignments", sJob & ".csv"), {"foid,featclass,surveyor,note,a,b,geom", "F1,Gully," & sUser & ",blocked,,,POINT(51.5 -0.1)"})
        RunConsole(sHome, "K-TEST | PerformCSVAssignment | " & sRoot)
        ' The job is kept under TransferQueue\sent\<surveyor>.
        Dim sSent() As String = File.ReadAllLines(Path.Combine(sRoot, "TransferQueue", "sent", sUser, sJob & ".JFL"))
        Assert.Equal("TEST", F("Company", sSent(0)))
        ' The point comes out as longitude then latitude, with 7 decimals and a z of 0.000 added:
        ' POINT(51.5 -0.1) becomes POINT(-0.1000000 51.5000000 0.000).
        Assert.Equal({"F1", "Gully", "POINT(-0.1000000 51.5000000 0.000)", "blocked"}, {"_FOID", "_CLASS", "_GEOM", "note"}.Select(Function(s) F(s, sSent(1))))
        Assert.Contains("/" & sUser & "/" & sJob & ".JFL", oFTP.GetFileList("/" & sUser))
        Dim sHTTP As String = Path.Combine(sRoot, "TransferQueue", "HTTPoutbox", sUser, sJob & ".JFL")
        Assert.Equal(sSent, File.ReadAllLines(sHTTP))
        ' The HTTP copy is deleted so that the next step must recreate it.
        File.Delete(sHTTP)

        ' the users' FTP folders are pulled into the HTTP outbox
        RunConsole(sHome, "K-TEST | TransferOutbox | " & sRoot)
        ' The copy comes back equal to the sent job, pulled from the surveyor's FTP folder, which
        ' is then emptied.
        Assert.Equal(sSent, File.ReadAllLines(sHTTP))
        Assert.Empty(oFTP.GetFileList("/" & sUser))
        oFTP.connect(False)
    End Sub

    <Fact>
    Public Sub PostGISJobs_InboxPushed_ExportedFromDB_BackgroundMapBuilt()
        Dim sHome As String = NewHome("pg", "GPSCOORDSYS=Integrated Ireland ITM")
        Dim sRoot As String = NewFolder("pg_root")
        ' The unique account also prefixes every FOID, so the database rows belong to this run
        ' alone.
        Dim sAccount As String = Unique("K-T")
        File.WriteAllText(Path.Combine(sRoot, "KportalHostedPostGIS.postgisconnection"), "127.0.0.1;5433;kportal;postgres;;0")
        Directory.CreateDirectory(Path.Combine(sRoot, "TransferQueue", "Inbox"))
        Directory.CreateDirectory(Path.Combine(sRoot, "TransferQueue", "exports"))
        ' A Gully point with a z of 5, and a Kerb line carrying its own _STYLE of Blue,1.
        File.WriteAllLines(Path.Combine(sRoot, "TransferQueue", "Inbox", "Job1.JFL"), {"{NAME:""Job1"",USER:""bob"",PROJECT:""P1""},",
            "{_FOID:""" & sAccount & "G1"",_CLASS:""Gully"",_GEOM:""POINT(-0.1 51.5 5)"",Depth:""1.5""},",
            "{_FOID:""" & sAccount & "K1"",_CLASS:""Kerb"",_GEOM:""LINESTRING(-0.1 51.5,-0.2 51.6)"",_STYLE:""Blue,1""},"})

        RunConsole(sHome, sAccount & " | PushAllAllNewFilesIntoPostGIS | " & sRoot)
        Assert.True(File.Exists(Path.Combine(sRoot, "TransferQueue", "pushed", "Job1.JFL")))

        ' The query dumps to Temp\IISGEN.JFL as well as to the GeoJSON export; the first record is
        ' the Gully, with USER as fielduser and NAME as jobname.
        RunConsole(sHome, sAccount & " | AutoGenerateExportsFromDB | " & sRoot & " | GEOJSON | MOPUP")
        Dim sRec As String = File.ReadAllLines(Path.Combine(sRoot, "Temp", "IISGEN.JFL"))(0)
        Assert.Equal({sAccount & "G1", "Gully", "bob", "Job1", "1.5"}, {"_FOID", "_CLASS", "fielduser", "jobname", "Depth"}.Select(Function(s) F(s, sRec)))
        Assert.Contains("""" & sAccount & "G1""", File.ReadAllText(Path.Combine(sRoot, "TransferQueue", "exports", "IISGEN.geoJSON")))

        ' a class's style from the style config, else the record's own
        File.WriteAllText(Path.Combine(sRoot, "Temp", "StyleConfig.TXT"), "Gully=Red,3" & vbCrLf)
        RunConsole(sHome, sAccount & " | BuildBackgroundMap | " & sRoot & " | Gullies")
        ' Gullies is both the group name and the layer name, so the archive is named
        ' Gullies-Gullies.zip.
        Dim sZip As String = Path.Combine(sRoot, "TransferQueue", "HTTPoutbox", "GlobalSync", "Gullies-Gullies.zip")
        Assert.Equal({"Gullies.GRP", "Gullies.LAY"}, ZipEntries(sZip))
        Dim sMap As String = Path.Combine(sRoot, "Temp", "Backgrounds", "Gullies", "Gullies")
        ' The first line gives a count of 2 and the extent over both geometries: min -0.2,51.5 and
        ' max -0.1,51.6. Each record follows as style and geometry, with the point written as
        ' POINT Z.
        Assert.Equal({"GRP,2,-0.2,51.5,-0.1,51.6", "Red,3,POINT Z (-0.1 51.5 5)", "Blue,1,LINESTRING(-0.1 51.5,-0.2 51.6)"}, File.ReadAllLines(sMap & ".GRP"))
        ' The LAY header is "***,128" followed by the field names, padded to 126 characters.
        Assert.Equal("***,128,_CLASS,_FOID,llgeom,company,fielduser,project,jobname,Depth".PadRight(126), File.ReadAllLines(sMap & ".LAY")(0))

        ' K4D's known stations: BASE, missing from the records, is added; the Excel export keeps the job in Temp\Legacy
        Directory.CreateDirectory(Path.Combine(sRoot, "Forms", "Templates"))
        File.WriteAllText(Path.Combine(sRoot, "Forms", "Templates", "Manual.csv"), "")
        ' Rows give station, X, Y and Z. ST1 appears in the records and BASE does not.
        File.WriteAllLines(Path.Combine(sRoot, "Forms", "Templates", "KnownData.csv"), {"ST1,100,200,5.2", "BASE,110,210,6"})
        File.WriteAllLines(Path.Combine(sRoot, "TransferQueue", "Inbox", "Job2.JFL"), {"{NAME:""Job2"",USER:""bob""},",
            "{_FOID:""" & sAccount & "S1"",_CLASS:""TotalStationReading"",_GEOM:""POINT(-0.1 51.5 5)"",m_StationName:""ST1"",Z:""5"",dH:""0.1""},"})
        ' Under another account, only Job2 is still in the Inbox, because Job1 was moved to pushed
        ' earlier.
        RunConsole(sHome, "K-K4D | PushAllAllNewFilesIntoPostGIS | " & sRoot)
        RunConsole(sHome, "K-K4D | AutoGenerateExportsFromDB | " & sRoot & " | XLS,Tpl | ")
        ' Exactly one IISGEN-*.JFL is expected in Temp\Legacy.
        Dim sLegacy() As String = File.ReadAllLines(Directory.GetFiles(Path.Combine(sRoot, "Temp", "Legacy"), "IISGEN-*.JFL").Single)
        ' The added BASE record takes X 110, Y 210 and Z 6 from KnownData.csv, with a dH of 0.000.
        Assert.Equal({"110", "210", "0.000", "6"}, {"X", "Y", "dH", "Z"}.Select(Function(s) F(s, sLegacy.Single(Function(r) F("m_StationName", r) = "BASE"))))
    End Sub

    <Fact>
    Public Sub OLEJob_NewJobsBecomePackagesWithMapTiles()
        Dim sHome As String = NewHome("ole")
        Dim sRoot As String = NewFolder("ole_root")
        Dim sDB As String = Path.Combine(sRoot, "jobs.sqlite")
        Dim oDB As New pelrito.pelritoDBaccess(sDB)
        oDB.SimpleQuery("CREATE TABLE jobs (foid TEXT, wkt TEXT, surveyor TEXT, job TEXT, note TEXT)")
        ' Bob has two rows in job J1; Ann has one, in J2.
        oDB.SimpleQuery("INSERT INTO jobs VALUES ('F1','POINT(400100 300100 0)','Bob','J1','a'),('F2','POINT(400300 300200 0)','Bob','J1','b'),('F3','POINT(1 1 0)','Ann','J2','c')")
        Dim sDef As String = Path.Combine(sRoot, "NewJobs.def")
        ' The definition names the database, the query, the class, which columns give the user and
        ' the job, and the WMS address for map tiles.
        File.WriteAllLines(sDef, {"SOURCEFILE=" & sDB, "QUERY=SELECT foid, wkt, surveyor, job, note FROM jobs", "CLASS=Survey",
                                  "USERFIELD=surveyor", "JOBFIELD=job", "WMSURL=http://127.0.0.1:8090/geoserver/ows/wms"})
        ' the users' outboxes; Ann's job was sent before
        Directory.CreateDirectory(Path.Combine(sRoot, "outbox", "Bob"))
        Directory.CreateDirectory(Path.Combine(sRoot, "outbox", "Ann"))
        ' An existing J2.ZMP counts as sent before and must stay untouched.
        File.WriteAllText(Path.Combine(sRoot, "outbox", "Ann", "J2.ZMP"), "sent before")

        RunConsole(sHome, " | CheckOLEForNewJobs | " & sRoot & " | " & sDef)
        Dim sZMP As String = Path.Combine(sRoot, "outbox", "Bob", "J1.ZMP")
        ' Bob's package holds one tile image with its world file, plus the job.
        Assert.Equal({"400000_300000.jgw", "400000_300000.jpg", "J1.JFL"}, ZipEntries(sZMP))
        Using z As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(sZMP), ms As New MemoryStream
            z("J1.JFL").Extract(ms)
            ' The lines are split on CRLF or LF, and empty lines are dropped.
            Dim sLines() As String = Text.Encoding.UTF8.GetString(ms.ToArray).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            ' The job header is named J1 and is followed by Bob's two records.
            Assert.Equal({"J1", "F1", "F2"}, {F("Name", sLines(0)), F("_FOID", sLines(1)), F("_FOID", sLines(2))})
        End Using
        Assert.Equal("sent before", File.ReadAllText(Path.Combine(sRoot, "outbox", "Ann", "J2.ZMP")))
        ' The tile cache folder for Bob exists but is empty after packaging.
        Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(sRoot, "wmscache", "Bob")))
    End Sub

    <Fact>
    Public Sub ConverterJobs_InboxJobExportedAsShapefile_FormsMadeFromAJob()
        Dim sHome As String = NewHome("conv")
        Dim sRoot As String = NewFolder("conv_root")
        ' The header names the export format; COMPANY chooses the company folder and USER the
        ' inbox subfolder.
        Dim sRecs() As String = {"{NAME:""Site7"",USER:""bob"",COMPANY:""Acme"",JobExportFormat:""Shapefile""},",
            "{_FOID:""M1"",_CLASS:""Manhole"",_GEOM:""POINT(400000 300000 0)"",_STYLE:""Red,3"",Depth:""1.5"",Note:""a"",_EDITTED:""2024-01-02 10:00:00""},",
            "{_FOID:""K1"",_CLASS:""Kerb"",_GEOM:""LINESTRING(400000 300000 0,400010 300010 0)"",Type:""Drop""},"}
        Directory.CreateDirectory(Path.Combine(sRoot, "TransferQueue", "Inbox"))
        File.WriteAllLines(Path.Combine(sRoot, "TransferQueue", "Inbox", "Site7.JFL"), sRecs)

        ' the hub inbox's job goes to its company's user inbox and is exported as its header asks
        RunConsole(sHome, " | ProcessAllNewFiles | " & sRoot)
        Dim sData As String = Path.Combine(sRoot, "Acme DaldaRix", "DesktopData")
        ' The job reaches the user's inbox unchanged.
        Assert.Equal(sRecs, File.ReadAllLines(Path.Combine(sData, "inbox", "bob", "Site7.JFL")))
        Assert.Equal({"Kerb.DBF", "Kerb.PRJ", "Kerb.SHP", "Kerb.SHX", "Manhole.DBF", "Manhole.PRJ", "Manhole.SHP", "Manhole.SHX"},
                     ZipEntries(Path.Combine(sData, "Export", "Site7", "Site7.ZIP")))
        ' This HOME sets no GPSCOORDSYS, and the PRJ names British_National_Grid.
        Assert.Contains("British_National_Grid", File.ReadAllText(Path.Combine(sData, "Export", "Site7", "Manhole.PRJ")))

        ' a form per class, beside the job's folder
        RunConsole(sHome, "K-Acme | MakeForm | " & Path.Combine(sData, "inbox", "bob", "Site7.JFL") & " | MULTIPLE")
        ' The form's first line gives the feature type and the styling from _STYLE, followed by
        ' the data fields in brackets. Depth, whose value is 1.5, is Numeric and Note is Text;
        ' fields starting with an underscore are left out.
        Assert.Equal({"{FeatureType:""Point"",FeatureStyling:""Red,3""},", "[", "{FieldName:""Depth"",FieldType:""Numeric""},", "{FieldName:""Note"",FieldType:""Text""},", "]"},
                     File.ReadAllLines(Path.Combine(sData, "inbox", "Forms", "Manhole.JSN")))
        ' A LINESTRING class becomes a Linear form.
        Assert.StartsWith("{FeatureType:""Linear""", File.ReadAllLines(Path.Combine(sData, "inbox", "Forms", "Kerb.JSN"))(0))
    End Sub

    <Fact>
    Public Sub CustomisationJob_PortalStyleOfTheNewestForm()
        Dim sRoot As String = NewFolder("css_root")
        Directory.CreateDirectory(Path.Combine(sRoot, "Forms"))
        File.WriteAllText(Path.Combine(sRoot, "Forms", "Old.JSN"), "{FeatureType:""Point""},")
        ' Old.JSN is dated a day back, which makes Kerb.JSN the newest form.
        File.SetLastWriteTime(Path.Combine(sRoot, "Forms", "Old.JSN"), Date.Now.AddDays(-1))
        File.WriteAllLines(Path.Combine(sRoot, "Forms", "Kerb.JSN"), {"{FeatureType:""Linear"",FeatureStyling:""Red,3""},", "[", "]"})

        RunConsole(NewHome("css"), "K-Acme | RebuildLatestCSS | " & Path.Combine(sRoot, "Forms") & " | " & Path.Combine(sRoot, "Portal"))
        ' Only the newest form gets a CSS, in a folder named from the account, here Acme.
        Assert.Equal({"Kerb.CSS"}, Directory.GetFiles(Path.Combine(sRoot, "Portal", "Acme")).Select(AddressOf Path.GetFileName))
        ' The FeatureStyling value Red,3 becomes line-color and line-width.
        Assert.Equal("#Kerb { line-color: Red; line-width: 3; }", File.ReadAllText(Path.Combine(sRoot, "Portal", "Acme", "Kerb.CSS")).Trim)
    End Sub

End Class
