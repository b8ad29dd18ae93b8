''' <summary>
''' Console jobs that gave wrong results through slips of the given code, each run from its action line as the console's
''' user runs it: the built console with the line, HOME a test folder that is also the job's root (Daldarix\settings.txt,
''' the upload folder dragdrop), against PostGIS on 127.0.0.1:5433 where the job reads it.
''' </summary>
Public Class GivenCodeSlipTests

    ''' <summary>
    ''' Builds a fresh job root that is also HOME for the console. It holds an empty
    ''' Daldarix\settings.txt, so no desktop setting of the test machine reaches the job, and a
    ''' PostGIS connection file at the root. Each call gets its own folder from NewFolder, so tests
    ''' never share files.
    ''' </summary>
    Private Shared Function NewRoot(sName As String) As String
        Dim sRoot As String = NewFolder(sName)
        Directory.CreateDirectory(Path.Combine(sRoot, "Daldarix"))
        File.WriteAllText(Path.Combine(sRoot, "Daldarix", "settings.txt"), "")
        ' The job reads its PostGIS connection from this semicolon-separated file in the root. It
        ' names the host and port the class summary gives.
        File.WriteAllText(Path.Combine(sRoot, "KportalHostedPostGIS.postgisconnection"), "127.0.0.1;5433;kportal;postgres;;0")
        Return sRoot
    End Function

    <Fact>
    Public Sub GenerateEmails_AnEmailNeverSentIsSentOnItsFirstCycle()
        Dim sRoot As String = NewRoot("emails")
        Directory.CreateDirectory(Path.Combine(sRoot, "TransferQueue", "exports"))
        Dim sINI As String = Path.Combine(sRoot, "K-emails.txt")
        ' Two emails with different Send values and no LastSent key. Neither has been sent, so
        ' each must be due on this first cycle whatever its interval.
        File.WriteAllLines(sINI, {"EMAILS=E1,E2", "E1-Title=Daily", "E1-Query=SELECT 1", "E1-Format=List|0", "E1-Recip=a@mail.example", "E1-Send=24",
                                  "E2-Title=Weekly", "E2-Query=SELECT 2", "E2-Format=List|0", "E2-Recip=b@mail.example", "E2-Send=168"})
        ' A second is taken off the start because LastSent is stored to whole seconds. A cycle
        ' started at 10:00:00.700 stores 10:00:00, which still lies in the range from
        ' 09:59:59.700.
        Dim dtStart As Date = Date.Now.AddSeconds(-1)

        RunConsole(sRoot, "K-TEST | GenerateEmails | " & sRoot)

        ' each was sent in this cycle, and the cycle's time is kept as its last sending
        For Each sID In {"E1", "E2"}
            ' LastSent is read back from the same INI file in dd/MM/yyyy HH:mm:ss with the
            ' invariant culture. A missing or otherwise formatted value makes ParseExact throw,
            ' failing the test.
            Dim dtSent As Date = Date.ParseExact(pelritoUtils.GetSetting(sID & "-LastSent", sINI), "dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            Assert.InRange(dtSent, dtStart, Date.Now)
        Next
    End Sub

    <Fact>
    Public Sub ProcessAutoAssignments_ZonesDueInTheRootsTempFolderBecomeJobs()
        Dim sRoot As String = NewRoot("zones")
        ' Three zones: Z1 is past due with an inspFreq of 6, Z2 is past due with no inspFreq, and
        ' Z3 is due far in the future, so it must make no job.
        Directory.CreateDirectory(Path.Combine(sRoot, "Temp"))
        File.WriteAllLines(Path.Combine(sRoot, "Temp", "IISGEN.JFL"), {
            "{_FOID:""Z1"",_CLASS:""Zone"",ZoneID:""11"",zoneName:""North"",inspector:""bob"",inspFreq:""6"",NextInspection:""01-Jan-2020""},",
            "{_FOID:""Z2"",_CLASS:""Zone"",ZoneID:""12"",zoneName:""South"",inspector:""amy"",NextInspection:""01-Feb-2021""},",
            "{_FOID:""Z3"",_CLASS:""Zone"",ZoneID:""13"",zoneName:""Later"",inspector:""bob"",NextInspection:""01-Jan-2099""},"})

        ' The action line names NextInspection, the field the zone records carry their due dates
        ' in.
        RunConsole(sRoot, "K-TEST | ProcessAutoAssignments | " & sRoot & " | NextInspection | user")

        Dim sOutbox As String = Path.Combine(sRoot, "TransferQueue", "HTTPoutbox")
        ' Job files are named zoneName-ZoneID-month, with the month in MMMyy form for the month of
        ' the run, so North with ZoneID 11 gives North-11- followed by that month.
        Dim sMonth As String = Date.Now.ToString("MMMyy")
        Dim sJob() As String = File.ReadAllLines(Path.Combine(sOutbox, "bob", "North-11-" & sMonth & ".JFL"))
        ' The job's first line carries JobDefaults ZoneID=11 and its second the zone record. Z1's
        ' NextInspection comes back advanced by six months, its inspFreq.
        Assert.Equal({"ZoneID=11", "Z1", "01-Jul-2020"}, {F("JobDefaults", sJob(0)), F("_FOID", sJob(1)), F("NextInspection", sJob(1))})
        ' Z2 has no inspFreq and still becomes a job, alone in its inspector's folder.
        Assert.Equal({"South-12-" & sMonth & ".JFL"}, Directory.GetFiles(Path.Combine(sOutbox, "amy")).Select(AddressOf Path.GetFileName))
        ' Z3 shares Z1's inspector, but because it is not yet due, that folder holds only North's
        ' job.
        Assert.Single(Directory.GetFiles(Path.Combine(sOutbox, "bob")))
    End Sub

    <Fact>
    Public Sub BatchCoordUpdate_ChangesOnlyTheNamedFields()
        Dim sRoot As String = NewRoot("coords")
        ' A random account prefix makes this run's FOIDs unique, keeping them apart from rows that
        ' earlier runs left in the shared PostGIS database.
        Dim sAccount As String = "K-S" & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpper
        Directory.CreateDirectory(Path.Combine(sRoot, "TransferQueue", "Inbox"))
        ' Both manholes carry old MHCoverLev values (9 and 8) and their own depths, so a leak of
        ' the old values into the new geometry or Depth would show.
        File.WriteAllLines(Path.Combine(sRoot, "TransferQueue", "Inbox", "Job1.JFL"), {"{NAME:""Job1"",USER:""bob"",PROJECT:""P1""},",
            "{_FOID:""" & sAccount & "M1"",_CLASS:""Manhole"",_GEOM:""POINT(-0.1 51.5 5)"",AssetID:""A1"",MHCoverLev:""9"",Depth:""1.9""},",
            "{_FOID:""" & sAccount & "M2"",_CLASS:""Manhole"",_GEOM:""POINT(-0.2 51.6 5)"",AssetID:""A2"",MHCoverLev:""8"",Depth:""2.8""},"})
        ' The job is pushed into PostGIS first, so BatchCoordUpdate has stored records to match
        ' the CSV's AssetIDs against.
        RunConsole(sRoot, sAccount & " | PushAllAllNewFilesIntoPostGIS | " & sRoot)
        Directory.CreateDirectory(Path.Combine(sRoot, "up"))
        File.WriteAllLines(Path.Combine(sRoot, "up", "Survey-Job1.CSV"), {"AssetID,-E/X-,-N/Y-,Z", "A1,530190.5,180200.25,12.5", "A2,520000,190000,8.75"})

        RunConsole(sRoot, sAccount & " | BatchCoordUpdate | " & Path.Combine(sRoot, "up") & " | " & sRoot)

        ' the old cover levels "9" and "8" stay out of the new geometry and the depths
        Dim sJob() As String = File.ReadAllLines(Path.Combine(sRoot, "Temp", "BatchUpdate.JFL"))
        ' Coordinates come out with three decimals, so 530190.5 becomes 530190.500. The new Z of
        ' 12.5 also becomes MHCoverLev as 12.500. Depth keeps 1.9 because the CSV names no depth.
        Assert.Equal({"POINT(530190.500 180200.250 12.500)", "12.500", "1.9"}, {"_GEOM", "MHCoverLev", "Depth"}.Select(Function(s) F(s, sJob(1))))
        Assert.Equal({"POINT(520000.000 190000.000 8.750)", "8.750", "2.8"}, {"_GEOM", "MHCoverLev", "Depth"}.Select(Function(s) F(s, sJob(2))))
    End Sub

    <Fact>
    Public Sub LandXMLUpload_AFaceWithAMissingPointIsSkipped()
        Dim sRoot As String = NewRoot("landxml")
        Directory.CreateDirectory(Path.Combine(sRoot, "Cache"))
        File.WriteAllText(Path.Combine(sRoot, "Cache", "t1.TSK"), "ASSIGNMENTBYQUERY,Surf1,Proj,,bob,a comment,,,surface.xml,,")
        Directory.CreateDirectory(Path.Combine(sRoot, "dragdrop"))
        File.WriteAllText(Path.Combine(sRoot, "dragdrop", "surface.xml"), "<?xml version=""1.0""?><LandXML><Surfaces><Surface name=""S""><Definition><Pnts>" &
            "<P id=""1"">100 200 5</P><P id=""2"">110 200 6</P><P id=""3"">100 210 7</P><P id=""4"">110 210 8</P></Pnts>" &
            "<Faces><F>1 2 3</F><F>2 4 3</F><F>1 3 9</F></Faces></Definition></Surface></Surfaces></LandXML>")
        Dim sOutbox As String = Path.Combine(sRoot, "TransferQueue", "Outbox")

        RunConsole(sRoot, "K-TEST | PeformWebRequestTasks | " & sRoot & " | " & sOutbox & " | user")

        ' point 9 does not exist: its face gets no triangle
        Dim sJob() As String = File.ReadAllLines(Path.Combine(sOutbox, "bob", "Surf1.JFL"))
        Assert.Equal("Surf1", F("Name", sJob(0)))
        Assert.Equal({"POLYGON(200.000 100.000 5.000,200.000 110.000 6.000,210.000 100.000 7.000)",
                      "POLYGON(200.000 110.000 6.000,210.000 110.000 8.000,210.000 100.000 7.000)"}, sJob.Skip(1).Select(Function(s) F("_GEOM", s)))
    End Sub

End Class
