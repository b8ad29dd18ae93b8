''' <summary>The frmExtras tools of frmExtras.Housekeeping.vb, each through its link click on files the test writes.</summary>
Public Class ExtrasHousekeepingTests

    ''' <summary>
    ''' Each file's text is its own relative path, so a later read shows which source a copy came
    ''' from.
    ''' </summary>
    Private Shared Sub Write(sRoot As String, ParamArray sFiles() As String)
        For Each sFile As String In sFiles
            Directory.CreateDirectory(Path.GetDirectoryName(sRoot & "/" & sFile))
            File.WriteAllText(sRoot & "/" & sFile, sFile)
        Next
    End Sub

    Private Shared Function Files(sRoot As String) As String()
        ' Paths come back relative to the root and ordinal-sorted, so upper case sorts before
        ' lower, e.g. CoA/K-Config.TXT before CoA/c1.txt.
        Return Directory.GetFiles(sRoot, "*", SearchOption.AllDirectories).Select(Function(s) s.Substring(sRoot.Length + 1)).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray
    End Function

    <Fact>
    Public Sub LinkLabel61_MissingFiles_CopiedToConfirmedCompaniesOnly()
        Dim sSource As String = NewFolder("x61_src"), sRoot As String = NewFolder("x61")
        Write(sSource, "c1.txt", "c2.txt")
        ' CoB lacks K-Config.TXT and Company Template is passed over even though it holds one, so
        ' only CoA receives the source files.
        Write(sRoot, "CoA/K-Config.TXT", "CoB/other.txt", "Company Template/K-Config.TXT")
        ' CoA's own c1.txt is kept, so only c2.txt, which it lacks, is copied in.
        File.WriteAllText(sRoot & "/CoA/c1.txt", "own")
        ClickExtras("LinkLabel61", sSource, sRoot, "K-Config.TXT", "")
        Assert.Equal({"CoA/K-Config.TXT", "CoA/c1.txt", "CoA/c2.txt", "CoB/other.txt", "Company Template/K-Config.TXT"}, Files(sRoot))
        Assert.Equal({"own", "c2.txt"}, {File.ReadAllText(sRoot & "/CoA/c1.txt"), File.ReadAllText(sRoot & "/CoA/c2.txt")})
    End Sub

    <Fact>
    Public Sub LinkLabel62_MatchingConnectionFiles_ReplacedAndBackedUp()
        Dim sRoot As String = NewFolder("x62")
        Write(sRoot, "CoA/a.postgisconnection", "CoB/b.postgisconnection", "CoC/readme.txt")
        ' Only this file contains masterconsoleapp. It gets the new text and its old text is kept
        ' as a .bakPG beside it, while the other connection files stay as written.
        File.WriteAllText(sRoot & "/CoA/KportalHostedPostGIS.postgisconnection", "old;5432;masterconsoleapp;u;p;1")
        Dim sNew As String = "127.0.0.1;5433;kportal;postgres;;0"
        Assert.Equal({"Done (1Updates)"}, ClickExtras("LinkLabel62", sRoot, "masterconsoleapp", sNew))
        Assert.Equal(sNew, File.ReadAllText(sRoot & "/CoA/KportalHostedPostGIS.postgisconnection"))
        Assert.Equal("old;5432;masterconsoleapp;u;p;1", File.ReadAllText(sRoot & "/CoA/KportalHostedPostGIS.bakPG"))
        Assert.Equal({"CoA/a.postgisconnection", "CoB/b.postgisconnection"}, {File.ReadAllText(sRoot & "/CoA/a.postgisconnection"), File.ReadAllText(sRoot & "/CoB/b.postgisconnection")})
    End Sub

    <Fact>
    Public Sub LinkLabel63_Transfer_CopiesMissingFilesButNotErrorsLogsImagesOrImageLibrary()
        Dim sSource As String = NewFolder("x63_src"), sTarget As String = NewFolder("x63_to")
        ' a.txt, CoA/job.JFL, CoA/sub/f.txt and CoA/Exports/r.txt are copied, giving 4Updates. The
        ' .ERR, .JPG, .LOG and .call files are not copied. Neither are the ImageLibrary, Archived,
        ' Temp and Pushed folders or the DOCX under Exports.
        Write(sSource, "a.txt", "b.ERR", "c.JPG", "d.LOG", "e.call", "CoA/job.JFL", "CoA/sub/f.txt", "CoA/ImageLibrary/i.txt",
              "Archived/h.txt", "Temp/t.txt", "CoA/Pushed/p.txt", "CoA/Exports/r.DOCX", "CoA/Exports/r.txt")
        File.WriteAllText(sTarget & "/g.txt", "keep")
        ' g.txt already exists in the target, so the source copy neither overwrites it nor counts
        ' as an update.
        Write(sSource, "g.txt")
        Assert.Equal({"Done (4Updates)"}, ClickExtras("LinkLabel63", sSource, sTarget, "Phase1"))
        Assert.Equal({"CoA/Exports/r.txt", "CoA/job.JFL", "CoA/sub/f.txt", "a.txt", "g.txt"}, Files(sTarget))
        Assert.Equal({"CoA/sub/f.txt", "keep"}, {File.ReadAllText(sTarget & "/CoA/sub/f.txt"), File.ReadAllText(sTarget & "/g.txt")})
        ' a cancelled source or target prompt ends the tool with nothing transferred
        Assert.Empty(ClickExtras("LinkLabel63"))
        Assert.Empty(ClickExtras("LinkLabel63", NewFolder("x63_cancel")))
    End Sub

    <Fact>
    Public Sub LinkLabel64_Network_KeepsLinesWithAnEndNearASampledMXPoint()
        Dim sDir As String = NewFolder("x64")
        ' every 21st MX line is sampled: lines 0 and 21, not the ones between
        File.WriteAllLines(sDir & "/mx.JFL", Enumerable.Range(0, 22).Select(Function(i) "{_FOID:""m" & i & """,_GEOM:""POINT(" & If(i = 0, "0 0", If(i = 21, "10000 0", "5000 5000")) & " 0)""},"))
        ' n1 starts 100 from m0 and n3 ends 200 from m21, so both are kept. n2 lies near unsampled
        ' points only, and n4's nearest end is 600 from m0, so both are dropped.
        File.WriteAllLines(sDir & "/net.JFL", {"{Name:""net""},", "{_FOID:""n1"",_GEOM:""LINESTRING(100 0 0,2000 0 0)""},",
            "{_FOID:""n2"",_GEOM:""LINESTRING(5000 4900 0,5100 5000 0)""},", "{_FOID:""n3"",_GEOM:""LINESTRING(8000 0 0,9800 0 0)""},", "{_FOID:""n4"",_GEOM:""LINESTRING(0 600 0,0 900 0)""},"})
        Assert.Equal({"Stripped 2/5"}, ClickExtras("LinkLabel64", sDir & "/net.JFL", sDir & "/mx.JFL", sDir & "/clipped.JFL"))
        Assert.Equal({"m0", "m21"}, File.ReadAllLines(sDir & "/SampledMX.JFL").Select(Function(s) F("_FOID", s)).ToArray)
        ' clipped.JFL holds the two kept lines and no header line.
        Assert.Equal({"n1", "n3"}, File.ReadAllLines(sDir & "/clipped.JFL").Select(Function(s) F("_FOID", s)).ToArray)
    End Sub

    <Fact>
    Public Sub LinkLabel65And66_Clean_MovesArchivesAndDeletesNotificationsAndErrors()
        Dim sWeb As String = NewFolder("x65"), sWebBak As String = NewFolder("x65_bak")
        Write(sWeb, "CoA/archived/a.txt", "CoA/notifications/n.txt", "CoA/keep.txt", "CoB/K-Uploads/u.txt")
        ' the backup roots hold the folders already: the move's copy makes none
        Directory.CreateDirectory(sWebBak & "/CoA/archived")
        Directory.CreateDirectory(sWebBak & "/CoB/K-Uploads")
        ' Three files leave the site: a.txt and u.txt move to the backup and n.txt is deleted.
        ' Their texts are their paths, 18 and 19 characters, so 37 bytes are backed up, shown as
        ' 37 / 1,000,000 = 3.7E-05.
        Assert.Equal({"Total Clean:3 BackupSize:3.7E-05"}, ClickExtras("LinkLabel65", sWeb, sWebBak))
        Assert.Equal({"CoA/keep.txt"}, Files(sWeb))
        Assert.Equal({"CoA/archived/a.txt", "CoB/K-Uploads/u.txt"}, Files(sWebBak))

        Dim sMC As String = NewFolder("x66"), sMCBak As String = NewFolder("x66_bak")
        ' list.txt stays in ImageLibrary while the p.jpg beside it moves. j.call and job.err are
        ' deleted and keep.JFL stays.
        Write(sMC, "CoA/ImageLibrary/list.txt", "CoA/Digitiser/j.call", "CoA/job.err", "CoA/keep.JFL")
        For Each sDir As String In {"/CoA/Archives", "/CoA/Cache/Completed", "/CoA/TransferQueue/Sent"}
            Directory.CreateDirectory(sMC & sDir)
            Directory.CreateDirectory(sMCBak & sDir)
        Next
        Directory.CreateDirectory(sMCBak & "/CoA/ImageLibrary")
        File.WriteAllBytes(sMC & "/CoA/Archives/x.txt", New Byte(1999) {})
        File.WriteAllBytes(sMC & "/CoA/ImageLibrary/p.jpg", New Byte(2999) {})
        File.WriteAllBytes(sMC & "/CoA/Cache/Completed/c.JFL", New Byte(999) {})
        File.WriteAllBytes(sMC & "/CoA/TransferQueue/Sent/s.JFL", New Byte(999) {})
        ' Six files are cleaned, four moved and two deleted. The moved ones hold 2000 + 3000 +
        ' 1000 + 1000 = 7000 bytes, reported as 0.007.
        Assert.Equal({"Total Clean:6 BackupSize:0.007"}, ClickExtras("LinkLabel66", sMC, sMCBak))
        Assert.Equal({"CoA/ImageLibrary/list.txt", "CoA/keep.JFL"}, Files(sMC))
        Assert.Equal({"CoA/Archives/x.txt", "CoA/Cache/Completed/c.JFL", "CoA/ImageLibrary/p.jpg", "CoA/TransferQueue/Sent/s.JFL"}, Files(sMCBak))
    End Sub

    <Fact>
    Public Sub LinkLabel68_Reports_CopiedForEachListedRowFoundInTheArchive()
        Dim sDir As String = NewFolder("x68"), sArchive As String = NewFolder("x68_arc")
        Write(sArchive, "R1.xlsx", "R2.xlsx", "R9.xlsx")
        ' Each row gives a report name in its second column. Quotes are stripped and extra columns
        ' ignored, and R3 is missing from the archive, so R1 and R2 are copied, giving 2 fixed. R9
        ' is never listed.
        File.WriteAllLines(sDir & "/list.txt", {"1" & vbTab & """R1""", "2" & vbTab & "R2" & vbTab & "x", "3" & vbTab & "R3"})
        Assert.Equal({"2 fixed"}, ClickExtras("LinkLabel68", "CO", sDir & "/list.txt", sDir & "/out", sArchive))
        ' The out folder did not exist before the click, so the tool creates it.
        Assert.Equal({"R1.xlsx", "R2.xlsx"}, Files(sDir & "/out"))
        Assert.Equal("R2.xlsx", File.ReadAllText(sDir & "/out/R2.xlsx"))
    End Sub

End Class
