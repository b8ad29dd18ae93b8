''' <summary>
''' 008's file jobs, each run by the built console from an action line (given on its command line, or in a task file
''' &lt;Daldarix&gt;\Tasks\*.TSK that ProcessWindowsScheduledTasks runs), HOME a test folder holding Daldarix\settings.txt.
''' </summary>
Public Class ConsoleFileJobTests

    ''' <summary>Each line becomes a task file of the user's Tasks folder; the console runs them all, then they are gone.</summary>
    Friend Shared Sub RunTasks(sHome As String, ParamArray sLines() As String)
        ' The task files go under HOME's Daldarix folder, in Tasks, which is where each test's
        ' settings already live.
        Dim sTasks As String = Path.Combine(sHome, "Daldarix", "Tasks")
        Directory.CreateDirectory(sTasks)
        For i As Integer = 0 To sLines.Length - 1
            ' Each line gets its own file, named by its index (t0.TSK, t1.TSK, ...), so no two
            ' lines can overwrite each other and each file holds exactly one action line.
            File.WriteAllText(Path.Combine(sTasks, "t" & i & ".TSK"), sLines(i))
        Next
        ' The account field before the first bar is left empty; only the verb is given.
        RunConsole(sHome, " | ProcessWindowsScheduledTasks")
        ' The folder must be empty once the console returns, so a job that leaves its task file
        ' behind fails the test even if its outputs are right.
        Assert.Empty(Directory.GetFiles(sTasks))
    End Sub

    ''' <summary>
    ''' Each entry's text names the archive it came from, so an assertion on an unpacked file shows
    ''' which ZIP produced it. The parent folder is created first because the ZIPs sit in nested
    ''' folders.
    ''' </summary>
    Private Shared Sub WriteZip(sZip As String, ParamArray sEntries() As String)
        Directory.CreateDirectory(Path.GetDirectoryName(sZip))
        Using z As New Ionic.Zip.ZipFile
            For Each s In sEntries
                ' For example, entry a2.txt of a.zip holds "in a.zip".
                z.AddEntry(s, "in " & Path.GetFileName(sZip))
            Next
            z.Save(sZip)
        End Using
    End Sub

    <Fact>
    Public Sub ScheduledTasks_UnZipTheTree_UploadCorrectedReports_ExecuteAProgram()
        Dim sHome As String = NewHome("tasks")
        Dim sRoot As String = NewFolder("tasks_root")
        ' a.zip sits at the top of zips and b.zip one level down in Road, to check that each ZIP's
        ' relative folder is kept under the target.
        WriteZip(Path.Combine(sRoot, "zips", "a.zip"), "a1.txt", "a2.txt")
        WriteZip(Path.Combine(sRoot, "zips", "Road", "b.zip"), "b1.txt")
        WriteZip(Path.Combine(sRoot, "upload", "r1.ZIP"), "R1.docx")
        WriteZip(Path.Combine(sRoot, "upload", "r2.ZIP"), "R2.docx")
        ' r3.ZIP mixes a normal entry with one whose name climbs out of the target through "../".
        WriteZip(Path.Combine(sRoot, "upload", "r3.ZIP"), "R3.docx", "../Old/R3.docx")
        ' The script writes "ran " plus its first argument into out.txt beside itself, so the
        ' argument the Execute job passes can be read back afterwards.
        File.WriteAllText(Path.Combine(sRoot, "tool.sh"), "#!/bin/sh" & vbLf & "echo ""ran $1"" > ""$(dirname ""$0"")/out.txt""" & vbLf)
        ' The script is made executable, and the test waits for chmod to finish before the console
        ' runs it.
        Process.Start("chmod", "+x " & Path.Combine(sRoot, "tool.sh")).WaitForExit()

        ' The second SearchAndUnZip line names a source folder that does not exist.
        ' ManualUploadOfCorrectedReports takes the upload folder and the root, and its output
        ' lands under the root's TransferQueue\Exports.
        RunTasks(sHome, "K-TEST | SearchAndUnZip | " & sRoot & "\zips | " & sRoot & "\unzipped",
                 "K-TEST | SearchAndUnZip | " & sRoot & "\none | " & sRoot & "\unzipped2",
                 "K-TEST | ManualUploadOfCorrectedReports | " & sRoot & "\upload | " & sRoot,
                 "K-TEST | Execute | " & sRoot & "\tool.sh | job7")

        ' each ZIP unpacks into the same place under the target, marked as converted
        Assert.Equal("in a.zip", File.ReadAllText(Path.Combine(sRoot, "unzipped", "a2.txt")))
        ' b.zip came from zips\Road, so its entry comes out under unzipped\Road rather than at the
        ' top of the target.
        Assert.Equal("in b.zip", File.ReadAllText(Path.Combine(sRoot, "unzipped", "Road", "b1.txt")))
        ' The marker takes the ZIP's name with .mrk in place of the extension, and it sits beside
        ' the ZIP.
        Assert.True(File.Exists(Path.Combine(sRoot, "zips", "Road", "b.mrk")))
        ' A missing source folder must not bring its target folder into being.
        Assert.False(Directory.Exists(Path.Combine(sRoot, "unzipped2")))
        ' corrected reports go to the exports, their ZIPs kept as .bakZIP
        Assert.Equal("in r2.ZIP", File.ReadAllText(Path.Combine(sRoot, "TransferQueue", "Exports", "R2.docx")))
        ' an entry that would land outside the exports is not unpacked, and its ZIP stays to be looked at
        Assert.Equal("in r3.ZIP", File.ReadAllText(Path.Combine(sRoot, "TransferQueue", "Exports", "R3.docx")))
        ' The absence of TransferQueue\Old shows that the "../Old/R3.docx" entry was not written
        ' outside Exports.
        Assert.False(Directory.Exists(Path.Combine(sRoot, "TransferQueue", "Old")))
        ' r1 and r2 are renamed to .bakZIP, while r3 keeps its .ZIP name because of its rejected
        ' entry; the upload folder holds nothing else.
        Assert.Equal({"r1.bakZIP", "r2.bakZIP", "r3.ZIP"}, Directory.GetFiles(Path.Combine(sRoot, "upload")).Select(AddressOf Path.GetFileName).OrderBy(Function(s) s))
        ' Trim drops the line break that echo adds.
        Assert.Equal("ran job7", File.ReadAllText(Path.Combine(sRoot, "out.txt")).Trim)
    End Sub

    <Fact>
    Public Sub ScheduledTasks_CleansingReport_ProgrammeLookup_NewFormDocument()
        Dim sHome As String = NewHome("reports")
        Dim sRoot As String = NewFolder("reports_root")
        Directory.CreateDirectory(Path.Combine(sRoot, "clean"))
        ' This older CSV sits beside the JFL; the listing below expects it to be gone after the
        ' report runs.
        File.WriteAllText(Path.Combine(sRoot, "clean", "old.CSV"), "old")
        ' Two Manholes, one of whose Note values holds a comma, one Kerb and one GeneralDefect.
        ' The listing below expects no CSV for GeneralDefect.
        File.WriteAllLines(Path.Combine(sRoot, "clean", "job.JFL"), {"{NAME:""Job1""},",
            "{_FOID:""M1"",_CLASS:""Manhole"",_GEOM:""POINT(1 2 3)"",Depth:""1.5""},",
            "{_FOID:""M2"",_CLASS:""Manhole"",_GEOM:""POINT(4 5 6)"",Depth:""2"",Note:""a, b""},",
            "{_FOID:""K1"",_CLASS:""Kerb"",_GEOM:""LINESTRING(0 0,1 1)"",Type:""Drop""},", "{_FOID:""D1"",_CLASS:""GeneralDefect"",_GEOM:""POINT(1 1)""},"})
        Directory.CreateDirectory(Path.Combine(sRoot, "Temp"))
        ' The job's input: M1 and M2 have rows in prog.CSV and M3 has none. M1 carries llgeom and
        ' company, and M2 carries jobname and an old Prog.
        File.WriteAllLines(Path.Combine(sRoot, "Temp", "IISGEN.JFL"), {"{NAME:""Export""},",
            "{_FOID:""M1"",_CLASS:""Manhole"",_GEOM:""POINT(1 2 3)"",llgeom:""POINT(0 0)"",company:""TEST"",Prog:""""},",
            "{_FOID:""M2"",_CLASS:""Manhole"",_GEOM:""POINT(4 5 6)"",jobname:""J"",Prog:""old""},",
            "{_FOID:""M3"",_CLASS:""Manhole"",_GEOM:""POINT(7 8 9)""},"})
        ' The lookup file is a header followed by FOID,programme rows; the action names it in its
        ' second field, relative to the root.
        File.WriteAllLines(Path.Combine(sRoot, "prog.CSV"), {"FOID,Prog", "M1,P7", "M2,P8"})
        Directory.CreateDirectory(Path.Combine(sRoot, "Forms", "Templates"))
        ' One field per line. Type has a FieldDesc, while Pic, a Photo field, has none; the table
        ' expected below uses the description as the label when there is one and the name
        ' otherwise.
        File.WriteAllLines(Path.Combine(sRoot, "Forms", "Kerb.jsn"), {"{FieldName:""Type"",FieldDesc:""Kerb type"",FieldType:""Text""}", "{FieldName:""Pic"",FieldType:""Photo""}"})
        ' A template that already exists, holding the plain text "kept".
        File.WriteAllText(Path.Combine(sRoot, "Forms", "Templates", "Old.docx"), "kept")
        Directory.CreateDirectory(Path.Combine(sHome, "Daldarix", "Resources"))
        ' The user's Daldarix\Resources gets the Empty.docx shipped in docApp\Resources beside the
        ' built 008_selnoNia program, ready for the BuildNewDOCX lines.
        File.Copy(Path.Combine(Path.GetDirectoryName(ProgramPath("008_selnoNia", "selnoNia")), "docApp", "Resources", "Empty.docx"), Path.Combine(sHome, "Daldarix", "Resources", "Empty.docx"))

        ' The first BuildNewDOCX line names a Kerb.docx that does not exist yet; its form Kerb.jsn
        ' sits one folder up, in Forms.
        RunTasks(sHome, "K-TEST | GenertateCleasingReport | " & sRoot & "\clean\job.JFL",
                 "K-TEST | ApplyProgrammeLookup | " & sRoot & " | prog.CSV",
                 "K-TEST | BuildNewDOCX | " & Path.Combine(sRoot, "Forms", "Templates", "Kerb.docx"),
                 "K-TEST | BuildNewDOCX | " & sRoot & "\Forms\Templates\Old.docx")

        ' one CSV a class: the record's own fields after the marker, the header from the last record
        Assert.Equal({"Kerb.CSV", "Manhole.CSV", "job.JFL"}, Directory.GetFiles(Path.Combine(sRoot, "clean")).Select(AddressOf Path.GetFileName).OrderBy(Function(s) s, StringComparer.Ordinal))
        ' Columns are _CLASS, _FOID, _GEOM, the marker, then the data fields, with the header
        ' taken from M2 so that it includes Note. M1 has no Note, so its row ends after Depth;
        ' values holding a comma, such as "a, b", are quoted.
        Assert.Equal({"_CLASS,_FOID,_GEOM,----DATA WILL BE IGNORED FROM HERE---,Depth,Note,", "Manhole,M1,POINT(1 2 3),-------------------,1.5,",
                      "Manhole,M2,POINT(4 5 6),-------------------,2,""a, b"","}, File.ReadAllLines(Path.Combine(sRoot, "clean", "Manhole.CSV")))
        ' Index 1 is the first row after the header; the comma inside the LINESTRING forces quotes
        ' around the geometry.
        Assert.Equal("Kerb,K1,""LINESTRING(0 0,1 1)"",-------------------,Drop,", File.ReadAllLines(Path.Combine(sRoot, "clean", "Kerb.CSV"))(1))

        ' the programme of each FOID in its key field; records without one dropped, export fields removed
        Dim sProg() As String = File.ReadAllLines(Path.Combine(sRoot, "Temp", "Programme.JFL"))
        ' The output opens with a new header named ProgrammeBuilder, then keeps the input's Export
        ' header, then M1 and M2.
        Assert.Equal({"ProgrammeBuilder", "Export", "M1", "M2"}, {F("NAME", sProg(0)), F("NAME", sProg(1)), F("_FOID", sProg(2)), F("_FOID", sProg(3))})
        ' Four lines in all, because M3 had no row in prog.CSV.
        Assert.Equal(4, sProg.Length)
        ' Prog is replaced from the CSV, including M2's old value, and the export fields company
        ' and jobname come out empty.
        Assert.Equal({"P7", "P8", "", ""}, {F("Prog", sProg(2)), F("Prog", sProg(3)), F("company", sProg(2)), F("jobname", sProg(3))})

        ' a blank template from the form; an existing document stays as it was
        Using fs As FileStream = File.OpenRead(Path.Combine(sRoot, "Forms", "Templates", "Kerb.docx"))
            ' Opening the file with NPOI also checks that the job wrote a readable DOCX.
            Dim doc As New NPOI.XWPF.UserModel.XWPFDocument(fs)
            ' The heading is the class, taken from the form's file name.
            Assert.Equal("Kerb", doc.Paragraphs(0).Text)
            ' The first column holds the label and the second a placeholder; the Photo field
            ' becomes an IMAGE placeholder with 200 in it.
            Assert.Equal({"Kerb type={Type}", "Pic={IMAGE:Pic:200:}"}, doc.Tables(0).Rows.Take(2).Select(Function(r) r.GetCell(0).GetText() & "=" & r.GetCell(1).GetText()))
        End Using
        ' The existing template must not be rebuilt: its text is still "kept".
        Assert.Equal("kept", File.ReadAllText(Path.Combine(sRoot, "Forms", "Templates", "Old.docx")))
    End Sub

    <Fact>
    Public Sub RunExternalCommit_TorteRelBesideTheConsoleCommitsTheInbox()
        Dim sRoot As String = NewFolder("commit_root")
        Directory.CreateDirectory(Path.Combine(sRoot, "DesktopData", "GIS"))
        Dim db As New pelrito.pelritoDBaccess(Path.Combine(sRoot, "DesktopData", "GIS", "Assets.sqlite"))
        ' E and N are the two coordinate columns that SOURCEGEOMETRY names in K-Sources.TXT.
        db.SimpleQuery("CREATE TABLE Trees (FOID TEXT, Species TEXT, E REAL, N REAL)")
        ' This maps class Trees to the table; the <DESKTOPDATA> token in SOURCEFILE must lead to
        ' the root's DesktopData, since the rows are expected in this very database.
        File.WriteAllText(Path.Combine(sRoot, "DesktopData", "K-Sources.TXT"), "{CLASS:""Trees"",SOURCETYPE:""SQLITE"",SOURCEFILE:""<DESKTOPDATA>\GIS\Assets.sqlite"",SOURCETABLE:""Trees"",SOURCEFOID:""FOID"",SOURCEGEOMETRY:""E,N""},")
        Directory.CreateDirectory(Path.Combine(sRoot, "TransferQueue", "Inbox"))
        ' Both records are marked as edited, and each POINT's third coordinate is 0. The assertion
        ' expects only the first two coordinates, as E and N.
        File.WriteAllLines(Path.Combine(sRoot, "TransferQueue", "Inbox", "job.JFL"), {"{NAME:""Job1""},",
            "{_FOID:""T1"",_CLASS:""Trees"",_GEOM:""POINT(10 20 0)"",_EDITTED:""Y"",Species:""Oak""},",
            "{_FOID:""T2"",_CLASS:""Trees"",_GEOM:""POINT(30 40 0)"",_EDITTED:""Y"",Species:""Ash""},"})

        ' There is no task file here; the action line goes straight to the console.
        RunConsole(NewHome("commit"), "K-TEST | RunExternalCommit | " & sRoot)

        ' Query returns the rows joined by line breaks, each as tab-separated name:value pairs;
        ' ORDER BY FOID keeps the expected text stable.
        Assert.Equal("FOID:T1" & vbTab & "Species:Oak" & vbTab & "E:10" & vbTab & "N:20" & Environment.NewLine &
                     "FOID:T2" & vbTab & "Species:Ash" & vbTab & "E:30" & vbTab & "N:40", db.Query("SELECT * FROM Trees ORDER BY FOID"))
        Assert.Empty(Directory.GetFiles(Path.Combine(sRoot, "TransferQueue", "Inbox")))
        ' inboxExternal must exist and be empty afterwards, as well as the Inbox.
        Assert.Empty(Directory.GetFiles(Path.Combine(sRoot, "TransferQueue", "inboxExternal")))
        ' The committed job is moved to pushed.
        Assert.True(File.Exists(Path.Combine(sRoot, "TransferQueue", "pushed", "job.JFL")))
    End Sub

    <Fact>
    Public Sub AutoGenerateExports_PushedJobAsShapefile_HMD_GeoJSON()
        ' Extra lines passed to NewHome here add GPSCOORDSYS to the settings.
        Dim sHome As String = NewHome("exports", "GPSCOORDSYS=Integrated Ireland ITM")
        ' Each format gets its own root, so one job's output cannot be mistaken for another's.
        Dim sRoots() As String = {NewFolder("exp_shp"), NewFolder("exp_hmd"), NewFolder("exp_geojson")}
        For Each sRoot In sRoots
            Directory.CreateDirectory(Path.Combine(sRoot, "TransferQueue", "pushed"))
            ' The same job in every root: a header named Site7, one Manhole point and one Kerb
            ' line.
            File.WriteAllLines(Path.Combine(sRoot, "TransferQueue", "pushed", "Site7.JFL"), {"{NAME:""Site7"",USER:""bob""},",
                "{_FOID:""M1"",_CLASS:""Manhole"",_GEOM:""POINT(400000 300000 0)"",Depth:""1.5""},",
                "{_FOID:""K1"",_CLASS:""Kerb"",_GEOM:""LINESTRING(400000 300000 0,400010 300010 0)"",Type:""Drop""},"})
        Next

        ' The last field of each line chooses the export format.
        RunTasks(sHome, "K-TEST | AutoGenerateExports | " & sRoots(0) & " | SHP", "K-TEST | AutoGenerateExports | " & sRoots(1) & " | HMD",
                 "K-TEST | AutoGenerateExports | " & sRoots(2) & " | GEOJSON")

        Dim sExports() As String = sRoots.Select(Function(s) Path.Combine(s, "TransferQueue", "exports")).ToArray
        ' The shapefile export writes DBF, PRJ, SHP and SHX files per class, zipped into
        ' exports\Site7\Site7.ZIP.
        Assert.Equal({"Kerb.DBF", "Kerb.PRJ", "Kerb.SHP", "Kerb.SHX", "Manhole.DBF", "Manhole.PRJ", "Manhole.SHP", "Manhole.SHX"}, ZipEntries(Path.Combine(sExports(0), "Site7", "Site7.ZIP")))
        ' The HMD export is an archive holding one JFL per class.
        Assert.Equal({"Kerb.JFL", "Manhole.JFL"}, ZipEntries(Path.Combine(sExports(1), "Site7.HMD")))
        ' Kerb.JFL holds two lines: the job header named Site7, then the K1 record.
        Assert.Equal({"Site7", "K1"}, File.ReadAllLines(Path.Combine(sExports(1), "Kerb.JFL")).Select(Function(s) F("NAME", s) & F("_FOID", s)))
        Dim sGeoJSON As String = File.ReadAllText(Path.Combine(sExports(2), "Site7.geoJSON"))
        ' GeoJSON is checked by content only, for one FOID and one field value.
        Assert.Contains("""M1""", sGeoJSON)
        Assert.Contains("""Drop""", sGeoJSON)
        ' each pushed job is marked as exported
        Assert.True(sRoots.All(Function(s) File.Exists(Path.Combine(s, "TransferQueue", "pushed", "Site7.mrk"))))
    End Sub

End Class
