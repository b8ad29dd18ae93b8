Imports System.Reflection
Imports System.Windows.Forms
Imports selnoNia

''' <summary>
''' 008, the master console: an action line given on the command line, a double-clicked action line, the Extras link.
''' </summary>
Public Class ConsoleTests

    Private Shared Function Member(f As frmMaster, sName As String) As Object
        ' The controls are read as non-public instance properties. If sName matched none,
        ' GetProperty would return Nothing and GetValue would throw.
        Return GetType(frmMaster).GetProperty(sName, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)
    End Function

    ''' <summary>The console started with an action line runs it on its timer, then closes.</summary>
    <Fact>
    Public Sub CommandLineActionRunsOnceAndCloses()
        Dim sFolder As String = NewFolder("console_cloud")
        Using z As New Ionic.Zip.ZipFile()
            z.AddEntry("scan.las", "LAS")
            ' The zip's name before "~" (Road1) names the folder the cloud is unpacked into.
            z.Save(Path.Combine(sFolder, "Road1~part1.zip"))
        End Using

        Dim iExit As Integer = RunProgram(ProgramPath("008_selnoNia", "selnoNia"), "K-Test | UnZipSinglePointCloud | " & sFolder, NewFolder("console_home"))

        Assert.Equal(0, iExit)
        Assert.Equal("LAS", File.ReadAllText(Path.Combine(sFolder, "Road1", "scan.las")))
        ' Once unpacked, the zip stays behind renamed with the .delme extension.
        Assert.True(File.Exists(Path.Combine(sFolder, "Road1~part1.delme")))
    End Sub

    ''' <summary>A double-clicked line reaches the method its verb names; a method without an account drops that field.</summary>
    <Fact>
    Public Sub DoubleClickedLineReachesItsJob()
        Dim sFolder As String = NewFolder("console_archive")
        Dim sOld As String = Path.Combine(sFolder, "old.TXT")
        File.WriteAllText(sOld, "old")
        ' Ten days old, so ArchiveData zips and deletes it while the new file stays.
        File.SetLastWriteTime(sOld, Date.Now.AddDays(-10))
        File.WriteAllText(Path.Combine(sFolder, "new.TXT"), "new")

        Using f As New frmMaster
            Dim lst As ListBox = CType(Member(f, "lstActions"), ListBox)
            lst.Items.Add("K-Test | ArchiveData | " & sFolder)
            lst.SelectedIndex = 0
            ' OnDoubleClick is protected, so it is called by reflection. The checks after the form
            ' is disposed rely on the job having finished within this call.
            GetType(Control).GetMethod("OnDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(lst, {EventArgs.Empty})
        End Using

        Assert.False(File.Exists(sOld))
        Assert.True(File.Exists(Path.Combine(sFolder, "new.TXT")))
        Using z As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(Directory.GetFiles(sFolder, "*.ZIP").Single)
            Assert.Equal("old.TXT", Path.GetFileName(z.Entries.Single.FileName))
        End Using
    End Sub

    <Fact>
    Public Sub ExtrasLinkOpensTheToolForm()
        Using f As New frmMaster
            ' OnLinkClicked is protected on LinkLabel; the event args carry no link.
            GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Member(f, "lnkExtras"), {New LinkLabelLinkClickedEventArgs(Nothing)})
            ' The tool form opens as a window of its own, so it is found among the open forms and
            ' closed explicitly.
            Dim fExtras As Form = Application.OpenForms.OfType(Of frmExtras).Single
            Assert.True(fExtras.Controls.Count > 70)
            fExtras.Close()
        End Using
    End Sub

End Class
