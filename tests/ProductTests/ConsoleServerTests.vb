Imports Rebex.Daldarix

''' <summary>
''' The rules and error paths of the console's server classes that its job tests (ConsoleJobTests) do not take, called
''' the way frmMaster calls them, against the servers .ci/run starts on 127.0.0.1: the FTP server (port 2121, account
''' K-TEST, password pass) and PostgreSQL with PostGIS (port 5433, database kportal with kglobal_schema.sql applied).
''' </summary>
Public Class ConsoleServerTests

    ''' <summary>
    ''' Shared by every FTP object a test opens, so the failure message raised by the second object
    ''' is still seen.
    ''' </summary>
    Private ReadOnly _lstMessages As New List(Of String)

    Private Function OpenFTP(sPassword As String) As pelritoIFTP
        ' The settings are written before ReadConfigFromSettings below reads them into the new
        ' object.
        pelritoUtils.SetConfigSetting("FTPSERVER", "127.0.0.1")
        pelritoUtils.SetConfigSetting("FTPPORT", "2121")
        pelritoUtils.SetConfigSetting("FTPPASSWORD", "pass")
        Dim oFTP As New pelritoIFTP
        ' The handlers are attached before Configure and connect, so none of their messages are
        ' missed.
        AddHandler oFTP.eProgressMessage, Sub(s) _lstMessages.Add(s)
        AddHandler oFTP.eErrorMessage, Sub(s) _lstMessages.Add(s)
        oFTP.ReadConfigFromSettings()
        oFTP.Configure("", "K-TEST", sPassword, 0)
        Return oFTP
    End Function

    Private Function ConnectionFile(sFolder As String) As String
        ' The file sits beside the job files in the test's own folder, and its fields match the
        ' other tests' store.
        Dim sFile As String = sFolder & "\KportalHostedPostGIS.postgisconnection"
        File.WriteAllText(sFile, "127.0.0.1;5433;kportal;postgres;;0" & Environment.NewLine)
        Return sFile
    End Function

    <Fact>
    Public Sub FtpFailuresAreReportedNotThrown()
        Dim oFTP As pelritoIFTP = OpenFTP("")
        Assert.True(oFTP.connect(True))
        ' Failures come back as Nothing or False, not as exceptions; the test fails if any of
        ' these calls throws.
        Assert.Null(oFTP.GetFileList("\NoSuchFolder"))
        Assert.False(oFTP.RetrieveFromFTP("/NoSuchFolder/a.JFL", NewFolder("ftpfail") & "\a.JFL", True))
        oFTP.connect(False)
        ' With the empty password the connect above succeeded, while "wrong" is refused and
        ' reported through eErrorMessage.
        Assert.False(OpenFTP("wrong").connect(True))
        Assert.Contains(_lstMessages, Function(s) s.StartsWith("FTP connect failed"))
    End Sub

    <Fact>
    Public Sub ResentRecordsReplaceRows_LinesAndAreasInOwnTables_GrayExport()
        Dim sFolder As String = NewFolder("pg")
        Dim sConn As String = ConnectionFile(sFolder)
        ' A fresh company per run, so the row counts below see only this test's rows.
        Dim sCompany As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 8)
        File.WriteAllLines(sFolder & "/job.JFL", {
            "{NAME:""Job1"",USER:""bob"",PROJECT:""P1""},",
            "{_FOID:""F1"",_CLASS:""Gully"",_GEOM:""POINT(-0.1 51.5 5)"",item:""Gully"",Depth:""1.5""},",
            "{_FOID:""F2"",_CLASS:""Pipe"",_GEOM:""LINESTRING(-0.1 51.5,-0.2 51.6)"",jobname:""Own""},",
            "{_FOID:""F3"",_CLASS:""Zone"",_GEOM:""POLYGON((0 51,1 51,1 52,0 51))""},"})
        Dim oPG As New pelrito.clsJFLtoPostGIS
        ' The point, line and polygon records all count, but each goes to its own table. The
        ' rebuilds below, each returning 1 per table, show how they were split.
        Assert.Equal(3, oPG.clsJFLtoGlobalPOSTGIS(sCompany, "bob", sFolder & "\job.JFL", sConn, "kglobal.tblasset"))
        ' Sent again, the records replace their rows.
        Assert.Equal(3, oPG.clsJFLtoGlobalPOSTGIS(sCompany, "bob", sFolder & "\job.JFL", sConn, "kglobal.tblasset"))

        Dim sSQL As String = "Select foid,ST_AsText(geom),featclass,company,fielduser,project,jobname,json,inspectjson FROM <TABLE> WHERE company ='" & sCompany & "'"
        ' <TABLE> in the SQL is replaced by the table argument, so the one query serves all three
        ' tables.
        Assert.Equal(1, oPG.RebuildJFLfromPostGISDBquery(sConn, "kglobal.tblasset", "MXTrial", sSQL, sFolder & "\Points.JFL"))
        Assert.Equal(1, oPG.RebuildJFLfromPostGISDBquery(sConn, "kglobal.tblasset_line", "MXTrial", sSQL, sFolder & "\Lines.JFL"))
        ' The record's own jobname field wins over the header's NAME Job1.
        Assert.Contains("jobname:""Own""", File.ReadAllText(sFolder & "/Lines.JFL"))
        Assert.Equal(1, oPG.RebuildJFLfromPostGISDBquery(sConn, "kglobal.tblasset_area", "MXTrial", sSQL, sFolder & "\Areas.JFL"))

        ' A query without featclass takes the class given; gray export restyles the records.
        oPG.SetToGrayExport(True)
        ' The query returns no featclass column, so every record takes the given class Gullies.
        ' The alias depth becomes the field name depth.
        Assert.Equal(1, oPG.RebuildJFLfromPostGISDBquery(sConn, "kglobal.tblasset", "Gullies", "Select foid,ST_AsText(geom),kglobal.jsonvalue(json,'Depth') as depth FROM <TABLE> WHERE company='" & sCompany & "' AND jsonvalue(json,'item')='Gully'", sFolder & "\Gray.JFL"))
        ' Gray export adds _STYLE "Gray,1", and the Z point comes back in the "POINT Z" form.
        Assert.Equal("{_FOID:""F1"",_CLASS:""Gullies"",_GEOM:""POINT Z (-0.1 51.5 5)"",depth:""1.5"",_STYLE:""Gray,1""},", File.ReadAllText(sFolder & "/Gray.JFL").Trim())
    End Sub

    <Fact>
    Public Sub QueriesAnswerInTheFormsTheConsoleReads()
        Dim sFolder As String = NewFolder("pgq")
        Dim sConn As String = ConnectionFile(sFolder)
        Dim sCompany As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 8)
        File.WriteAllLines(sFolder & "/job.JFL", {"{NAME:""J""},", "{_FOID:""A"",_CLASS:""Gully"",_GEOM:""POINT(0 51)""},", "{_FOID:""B"",_CLASS:""Gully"",_GEOM:""POINT(0 52)""},"})
        Dim oPG As New pelrito.clsJFLtoPostGIS
        Assert.Equal(2, oPG.clsJFLtoGlobalPOSTGIS(sCompany, "u", sFolder & "\job.JFL", sConn, "kglobal.tblasset"))

        Assert.Equal(2, oPG.SimpleQuery(sConn, "kglobal.tblasset", "SELECT count(*) FROM kglobal.tblasset WHERE company in('" & sCompany & "')"))
        ' Each column comes back as "name|value" (with the separator given) and the columns are
        ' joined by a tab.
        Assert.Equal("featclass|Gully" & vbTab & "n|2", oPG.Query(sConn, "kglobal.tblasset", "SELECT featclass,count(*) as n FROM <TABLE> WHERE company='" & sCompany & "' GROUP BY featclass", "|"))
        ' Failing SQL gives -1 from both calls instead of an exception.
        Assert.Equal(-1, oPG.SimpleQuery(sConn, "kglobal.tblasset", "SELECT nothing FROM nowhere"))
        Assert.Equal(-1, oPG.RebuildJFLfromPostGISDBquery(sConn, "kglobal.tblasset", "X", "SELECT nothing FROM nowhere", sFolder & "\x.JFL"))
    End Sub

End Class
