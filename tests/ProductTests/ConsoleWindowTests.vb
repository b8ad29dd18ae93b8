Imports System.Windows.Forms
Imports selnoNia

''' <summary>
''' 008's window run in the test's process: its list of ActionList.TXT (in the folder redirect.txt beside the program
''' names), the automation box whose timer runs the lines in turn, and the Refresh link.
''' </summary>
Public Class ConsoleWindowTests

    ''' <summary>Lets the window's timer run until the condition holds (20 s at most).</summary>
    Private Shared Sub WaitFor(bDone As Func(Of Boolean))
        Dim dtEnd As Date = Date.Now.AddSeconds(20)
        While Not bDone() AndAlso Date.Now < dtEnd
            pelritoUtils.pauseForMilliSecs(50)
        End While
        Assert.True(bDone())
    End Sub

    <Fact>
    Public Sub AutomationRunsTheLinesInTurn_RefreshReloads_MissingListIsReported()
        Dim sFolder As String = NewFolder("window")
        For Each s In {"z1", "z2"}
            Directory.CreateDirectory(Path.Combine(sFolder, s))
            Using z As New Ionic.Zip.ZipFile
                z.AddEntry(s & ".txt", "from " & s)
                z.Save(Path.Combine(sFolder, s, s & ".zip"))
            End Using
        Next
        Dim sList As String = Path.Combine(sFolder, "ActionList.TXT")
        File.WriteAllLines(sList, {"K-TEST | SearchAndUnZip | " & sFolder & "\z1 | " & sFolder & "\t1", "K-TEST | SearchAndUnZip | " & sFolder & "\z2 | " & sFolder & "\t2"})
        Dim sRedirect As String = Path.Combine(pelritoUtils.getAppPath(), "redirect.txt")
        File.WriteAllText(sRedirect, sFolder)
        Try
            Using f As New frmMaster
                Dim lst As ListBox = CType(f.Controls.Find("lstActions", True).Single, ListBox)
                Assert.Empty(ClickLink(f, "lblRefresh"))
                Assert.Equal(2, lst.Items.Count)

                ' from the selected line after the countdown, then the next, then back to the first
                lst.SelectedIndex = 0
                Dim chk As CheckBox = CType(f.Controls.Find("chkAutomationOn", True).Single, CheckBox)
                chk.Checked = True
                WaitFor(Function() File.Exists(Path.Combine(sFolder, "t1", "z1.txt")))
                Assert.False(Directory.Exists(Path.Combine(sFolder, "t2")))
                Assert.Equal(1, lst.SelectedIndex)
                WaitFor(Function() File.Exists(Path.Combine(sFolder, "t2", "z2.txt")))
                Assert.Equal(0, lst.SelectedIndex)
                chk.Checked = False

                ' with no line selected the first runs, then the next is selected
                Directory.Delete(Path.Combine(sFolder, "t1"), True)
                File.Delete(Path.Combine(sFolder, "z1", "z1.mrk"))
                lst.SelectedIndex = -1
                chk.Checked = True
                WaitFor(Function() File.Exists(Path.Combine(sFolder, "t1", "z1.txt")))
                Assert.Equal(1, lst.SelectedIndex)
                chk.Checked = False

                File.WriteAllLines(sList, {"K-TEST | A", "K-TEST | B", "K-TEST | C"})
                ClickLink(f, "lblRefresh")
                Assert.Equal({"K-TEST | A", "K-TEST | B", "K-TEST | C"}, lst.Items.Cast(Of String))

                File.Delete(sList)
                Assert.Equal({"No Action Definition File" & Environment.NewLine & sFolder & "\ActionList.TXT"}, ClickLink(f, "lblRefresh"))
                Assert.Empty(lst.Items)
            End Using
        Finally
            File.Delete(sRedirect)
        End Try
    End Sub

End Class
