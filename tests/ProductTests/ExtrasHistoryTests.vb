Imports selnoNia

''' <summary>frmExtras.History.vb's tools: ESB and gully histories, ESB replay, the K-Services folders, the compressed OSTN grid.</summary>
Public Class ExtrasHistoryTests

    <Fact>
    Public Sub EsbHistoryWritesEachTasksHistoryFromItsLastSegment()
        Dim sInbox As String = NewFolder("esb_inbox"), sHistory As String = NewFolder("esb_history")
        Directory.CreateDirectory(Path.Combine(sInbox, "u1"))
        Directory.CreateDirectory(Path.Combine(sInbox, "u2"))
        ' The empty base file and its (2) segment form one task, and the history is read from the
        ' (2) segment, the last one.
        File.WriteAllText(Path.Combine(sInbox, "u1", "MV Inventory 12 HC3.exported"), "")
        ' Four lines with one blank give 3records. The double space in the task name is collapsed
        ' in the history file's name and in its lines.
        File.WriteAllLines(Path.Combine(sInbox, "u1", "MV Inventory 12 HC3(2).exported"), {"{Name:""Task  A"",DateCreated:""2024-01-02 09:00"",User:""ann""}",
            "{_FOID:""1"",_CLASS:""P"",_GEOM:""POINT(1 2 0)""},", "", "{FinishedTime:""2024-01-05 10:00""}"})
        ' Task B has no FinishedTime, so it gets no Finished line, and its Received time comes
        ' from JobReopened.
        File.WriteAllLines(Path.Combine(sInbox, "u2", "MV Hazard 7 HC1.exported"), {"{Name:""Task B"",DateCreated:""2024-02-01"",User:""bob""}",
            "{JobReopened:""2024-02-03 08:00""}"})

        ClickExtras("lnkESBHistory", sInbox, "pdf", sHistory)

        ' Received and Finished show only the date part of FinishedTime, while Assignment keeps
        ' DateCreated as written.
        Assert.Equal({"Assignment:Task A, FieldUser:ann, At:2024-01-02 09:00", "Received:Task A, FieldUser:ann, At:2024-01-05,3records",
                      "Finished:Task A, FieldUser:ann, At:2024-01-05,3records"}, File.ReadAllLines(Path.Combine(sHistory, "Task A.TXT")))
        Assert.Equal({"Assignment:Task B, FieldUser:bob, At:2024-02-01", "Received:Task B, FieldUser:bob, At:2024-02-03,2records"},
                     File.ReadAllLines(Path.Combine(sHistory, "Task B.TXT")))
    End Sub

    <Fact>
    Public Sub GullyHistoryWritesSixInspectionsAndTheGullyPlusRecord()
        Dim sFolder As String = NewFolder("gully")
        Dim sGullys As String = Path.Combine(sFolder, "Gullys.JFL")
        File.WriteAllLines(sGullys, {"{Name:""gullies""}", "{_FOID:""G1"",_CLASS:""Gully"",_GEOM:""POINT(526000 170600 0)"",SiteName:""Merton Road""},",
                                     "{_FOID:""G2"",_CLASS:""Gully"",_GEOM:""POINT(526100 170700 0)"",SiteName:""Grove Road""},"})

        Assert.Equal({"done"}, ClickExtras("lblGullyHistory", sGullys))

        Dim sHistory As String() = File.ReadAllLines(Path.Combine(sFolder, "GullyHistory.JFL"))
        ' Twelve lines for two gullies means six inspections each, tagged in the _FOID with a year
        ' suffix, from G1's first to G2's last.
        Assert.Equal(12, sHistory.Length)
        Assert.Equal({"G1-2011", "G2-2016"}, {F("_FOID", sHistory(0)), F("_FOID", sHistory(11))})
        Assert.Equal({"50%", "25%"}, {F("SiltLevel", sHistory(5)), F("SiltLevel", sHistory(11))})
        Dim sPlus As String() = File.ReadAllLines(Path.Combine(sFolder, "GullyPlus.JFL"))
        ' GullyPlus holds one summary per gully, with its last inspection and visit taken from the
        ' newest history entry. G1 and G2 differ in area, schedule and recommendation.
        Assert.Equal({"GullyPlus", "Area 1", "6 Months", "Correct", "G1-2016", "01/03/2016"},
                     {"_CLASS", "InsArea", "Schedule", "RecomSched", "LstInspect", "LstVisitDt"}.Select(Function(k) F(k, sPlus(0))))
        Assert.Equal({"Area 3", "12 Months", "Decrease", "25%"}, {"InsArea", "Schedule", "RecomSched", "LstSiltLev"}.Select(Function(k) F(k, sPlus(1))))
    End Sub

    <Fact>
    Public Sub ReplayStagesTheLastSegmentOfNewInventories()
        Dim sInbox As String = NewFolder("replay_inbox"), sReplay As String = NewFolder("replay")
        Dim sUser As String = Path.Combine(sInbox, "u1")
        Directory.CreateDirectory(sUser)
        File.WriteAllText(Path.Combine(sUser, "MV Inventory 5.exported"), "five")
        File.WriteAllText(Path.Combine(sUser, "MV Inventory 6.exported"), "six root")
        ' For inventory 6 the (1) segment supersedes the root file, so only its text is staged.
        File.WriteAllText(Path.Combine(sUser, "MV Inventory 6(1).exported"), "six last")
        File.WriteAllText(Path.Combine(sUser, "MV Inventory 4.exported"), "old")
        ' Back-dating inventory 4's write time leaves it out of the staged set.
        File.SetLastWriteTime(Path.Combine(sUser, "MV Inventory 4.exported"), New Date(2017, 4, 30))

        Assert.Equal({"done"}, ClickExtras("LinkLabel2", sInbox, sReplay))

        ' Staged files drop the segment suffix and take a .JFL extension.
        Assert.Equal({"MV Inventory 5.JFL", "MV Inventory 6.JFL"}, Directory.GetFiles(sReplay).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s))
        Assert.Equal("five", File.ReadAllText(Path.Combine(sReplay, "MV Inventory 5.JFL")))
        Assert.Equal("six last", File.ReadAllText(Path.Combine(sReplay, "MV Inventory 6.JFL")))
    End Sub

    <Fact>
    Public Sub KServicesStructureMakesRoadFoldersAndCentreLineShapefiles()
        Dim sRoot As String = NewFolder("kservices")
        Directory.CreateDirectory(Path.Combine(sRoot, "Town"))
        ' The columns are ward, road name, length and centre-line WKT. The second row has no ward,
        ' a trailing comma, a slash in the length and no geometry.
        File.WriteAllLines(Path.Combine(sRoot, "Town", "roadnames.txt"), {"W1" & vbTab & "High St" & vbTab & "12.50" & vbTab & "LINESTRING(0 0,10 0)",
                                                                           "" & vbTab & "Low Rd," & vbTab & "3/4" & vbTab & ""})

        Assert.Equal({"done"}, ClickExtras("LinkLabel3", "Town", sRoot))

        Dim sWards As String = Path.Combine(sRoot, "Town", "calrinix_Town_data", "Extraction Data Repository", "Wards")
        Dim sHigh As String = Path.Combine(sWards, "W1", "High St-12.5")
        Assert.True(Directory.Exists(Path.Combine(sHigh, "Export")))
        ' An empty ward becomes UnkownWard, the comma is dropped, and / becomes !! so the length
        ' fits a folder name. 12.50 is written as 12.5.
        Assert.True(Directory.Exists(Path.Combine(sWards, "UnkownWard", "Low Rd-3!!4", "Export")))
        ' The same road folders are made in the _las tree as in the _data tree.
        Assert.True(Directory.Exists(Path.Combine(sRoot, "Town", "calrinix_Town_las", "Extraction Data Repository", "Wards", "UnkownWard", "Low Rd-3!!4")))
        Dim sCL As String = File.ReadAllLines(Path.Combine(sHigh, "CL.JFL")).Where(Function(s) s <> "").Single
        Assert.Equal({"High St-12.5", "LINESTRING(0 0,10 0)"}, {F("_FOID", sCL), F("_GEOM", sCL)})
        Assert.True(File.Exists(Path.Combine(sHigh, "CL.SHP")))
        ' A road with no WKT gets its folders but no centre-line JFL.
        Assert.False(File.Exists(Path.Combine(sWards, "UnkownWard", "Low Rd-3!!4", "CL.JFL")))
    End Sub

    <Fact>
    Public Sub OstnCompressedPacksEachLinesCorrectionsAsShorts()
        Dim sFolder As String = NewFolder("ostn")
        Dim sGrid As String = Path.Combine(sFolder, "grid.txt")
        ' Each row holds an index, an easting, a northing and three corrections.
        File.WriteAllLines(sGrid, {"1,0,0,99.5,-59.95,45.25", "2,700000,0,100.25,-60.5,0"})

        Assert.Equal({"done"}, ClickExtras("LinkLabel4", sGrid))

        Using r As New BinaryReader(File.OpenRead(Path.Combine(sFolder, "grid.TRN")))
            ' Twelve bytes are two rows of three 2-byte shorts, so the grid position itself is not
            ' stored.
            Assert.Equal(12, r.BaseStream.Length)
            ' The first row reads back as (99.5 − 100) × 1000 = −500, (−59.95 + 60) × 1000 = 50
            ' and (45.25 − 50) × 1000 = −4750. The second row's zero correction stays 0 rather
            ' than −50000, which no short can hold.
            Assert.Equal(New Short() {-500, 50, -4750, 250, -500, 0}, Enumerable.Range(0, 6).Select(Function(i) r.ReadInt16).ToArray)
        End Using
    End Sub

End Class
