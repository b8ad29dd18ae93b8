Imports System.Diagnostics
Imports NetTopologySuite.IO.Esri

''' <summary>
''' Jobs that gave wrong results through the added helpers: JSON keys inside a .dac file's text (frmExtras "Fix OVIS21
''' LatLng"), the json column of a query read into an e-mail list (GenerateEmails), and the shapefiles of the carto
''' and export jobs written in the grid their .PRJ names (PublishToCarto, PrepareForExport).
''' </summary>
Public Class AddedCodeFaultTests

    Private Shared Function Unique(sPrefix As String) As String
        Return sPrefix & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpper
    End Function

    ''' <summary>A test's HOME with the desktop settings and the company's own settings.</summary>
    Private Shared Function NewHome(sCompany As String, ParamArray sCompanySettings() As String) As String
        Dim sHome As String = NewFolder("acf_home")
        Directory.CreateDirectory(Path.Combine(sHome, "Daldarix", sCompany & " DaldaRix"))
        File.WriteAllText(Path.Combine(sHome, "Daldarix", "settings.txt"), "")
        File.WriteAllLines(Path.Combine(sHome, "Daldarix", sCompany & " DaldaRix", "settings.txt"), sCompanySettings)
        Return sHome
    End Function

    ''' <summary>A company root holding the asset store's connection, with the records stored for the company.</summary>
    Private Shared Function NewRoot(sCompany As String, ParamArray sRecords() As String) As String
        Dim sRoot As String = NewFolder("acf_root")
        Dim sConnection As String = Path.Combine(sRoot, "KportalHostedPostGIS.postgisconnection")
        File.WriteAllText(sConnection, "127.0.0.1;5433;kportal;postgres;;0")
        File.WriteAllLines(Path.Combine(sRoot, "Store.JFL"), {"{NAME:""Store""},"}.Concat(sRecords))
        Assert.Equal(sRecords.Length, New pelrito.clsJFLtoPostGIS().clsJFLtoGlobalPOSTGIS(sCompany, "bob", Path.Combine(sRoot, "Store.JFL"), sConnection, "kglobal.tblasset"))
        Return sRoot
    End Function

    <Fact>
    Public Sub FixOvisLatLng_AttributesInsideTheCommandText()
        Dim sSource As String = NewFolder("dac_src"), sTarget As String = NewFolder("dac_out")
        Directory.CreateDirectory(Path.Combine(sSource, "sub"))
        Dim sHead As String = "{""Command"":""Reflection.Commands.AddAsset"",""Parameters"":[{""Company"":""OVIS"","
        File.WriteAllText(Path.Combine(sSource, "a.dac"), sHead & """Lat"":0.0,""Lng"":0.0,""EastNorth"":""0 0"",""Text"":""{%22Class%22:%22Pole%22,%22OrigLATITUDE%22:%22-23.5505%22,%22OrigLONGITUDE%22:%22-46.6333%22}""}]}")
        File.WriteAllText(Path.Combine(sSource, "sub", "c.dac"), sHead & """Lat"":51.5,""Lng"":-0.1,""EastNorth"":""0 0"",""Text"":""{%22Latitude%22:-22.9068,%22Longitude%22:-43.1729}""}]}")
        ' already in place: left alone
        File.WriteAllText(Path.Combine(sSource, "b.dac"), sHead & """Lat"":-15.79,""Lng"":-47.88,""EastNorth"":""0 0"",""Text"":""{%22OrigLATITUDE%22:%221%22,%22OrigLONGITUDE%22:%222%22}""}]}")

        Using f As New selnoNia.frmExtras
            f.Show()
            Assert.Equal({"2 fixed"}, ClickLink(f, "LinkLabel67", sSource, sTarget))
        End Using
        Assert.Equal({"a.dac", "c.dac"}, Directory.GetFiles(sTarget).Select(AddressOf Path.GetFileName).OrderBy(Function(s) s))
        Assert.StartsWith(sHead & """Lat"":-23.5505,""Lng"":-46.6333,""EastNorth"":", File.ReadAllText(Path.Combine(sTarget, "a.dac")))
        Assert.StartsWith(sHead & """Lat"":-22.9068,""Lng"":-43.1729,""EastNorth"":", File.ReadAllText(Path.Combine(sTarget, "c.dac")))
    End Sub

    <Fact>
    Public Sub GenerateEmails_ListColumnsReadTheJsonColumn()
        Dim sCompany As String = Unique("ML")
        Dim sRoot As String = NewRoot(sCompany, "{_FOID:""" & sCompany & "-1"",_CLASS:""Gully"",_GEOM:""POINT(-0.1 51.5)"",Depth:""1.5"",Material:""PVC""},",
                                      "{_FOID:""" & sCompany & "-2"",_CLASS:""Gully"",_GEOM:""POINT(-0.2 51.6)"",Depth:""2.25"",Material:""Clay""},")
        Directory.CreateDirectory(Path.Combine(sRoot, "TransferQueue", "exports"))
        ' E2 went out an hour ago: not due
        File.WriteAllLines(Path.Combine(sRoot, "K-emails.txt"), {"EMAILS=E1,E2",
            "E1-Title=Gullies", "E1-Query=SELECT foid,json FROM <TABLE> WHERE company='" & sCompany & "' ORDER BY foid", "E1-Format=List|0,1.Depth,1.Material",
            "E1-Recip=ops@mail.example", "E1-Send=24", "E1-LastSent=2020-01-01 00:00:00",
            "E2-Title=Again", "E2-Query=SELECT foid FROM <TABLE>", "E2-Format=List|0", "E2-Recip=ops@mail.example", "E2-Send=24",
            "E2-LastSent=" & Date.Now.AddHours(-1).ToString("yyyy-MM-dd HH:mm:ss")})
        ' the console queues the e-mail under its literal C:\daldarix\Digitiser\EmailQueue, which Mono takes as a
        ' folder of the run's working folder
        Dim sWork As String = NewFolder("acf_work")
        Dim sQueue As String = Path.Combine(sWork, "C:", "daldarix", "Digitiser", "EmailQueue")
        Directory.CreateDirectory(sQueue)
        Dim psi As New ProcessStartInfo("mono", """" & ProgramPath("008_selnoNia", "selnoNia") & """ ""K-" & sCompany & " | GenerateEmails | " & sRoot & """") With {.UseShellExecute = False, .WorkingDirectory = sWork}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("HOME") = NewHome(sCompany)
        Using p As Process = Process.Start(psi)
            Assert.True(p.WaitForExit(120000))
        End Using

        Dim sEmail As String = File.ReadAllText(Directory.GetFiles(sQueue).Single)
        Assert.Equal("Gullies", F("Subject", sEmail))
        Assert.Contains("<tr><th>0</th><th>Depth</th><th>Material</th></tr><tr><td>" & sCompany & "-1</td><td>1.5</td><td>PVC</td></tr><tr><td>" &
                        sCompany & "-2</td><td>2.25</td><td>Clay</td></tr></table>", sEmail)
    End Sub

    <Fact>
    Public Sub CartoAndExportShapefiles_LatLongRecordsInTheGridOfThePrj()
        Dim sCompany As String = Unique("SG")
        Dim sClass As String = "Gully" & sCompany, sIrish As String = "Valve" & sCompany
        ' G1 and G2 are already in grid coordinates
        Dim sStore As String = NewRoot(sCompany, "{_FOID:""L1"",_CLASS:""" & sClass & """,_GEOM:""POINT(-0.1276 51.5072)""},", "{_FOID:""G1"",_CLASS:""" & sClass & """,_GEOM:""POINT(530000 180000)""},",
                "{_FOID:""D1"",_CLASS:""" & sIrish & """,_GEOM:""POINT(-6.2603 53.3498)""},", "{_FOID:""G2"",_CLASS:""" & sIrish & """,_GEOM:""POINT(715000 734000)""},")
        Dim sHome As String = NewHome(sCompany, "SKIPFTPSEND=true")
        Dim Points = Function(sRoot As String, sCls As String)
                         Using z As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(Path.Combine(sRoot, "StageingArea", sCls & ".ZIP")), fsShp As New MemoryStream, fsDbf As New MemoryStream
                             z(sCls & ".SHP").Extract(fsShp)
                             z(sCls & ".DBF").Extract(fsDbf)
                             fsShp.Position = 0 : fsDbf.Position = 0
                             Dim oPrj As New MemoryStream
                             z(sCls & ".PRJ").Extract(oPrj)
                             Return {Text.Encoding.ASCII.GetString(oPrj.ToArray).Split(","c)(0)}.Concat(Shapefile.ReadAllFeatures(fsShp, fsDbf).
                                 Select(Function(o) o.Attributes("FOID").ToString & " " & Math.Round(o.Geometry.Coordinate.X) & " " & Math.Round(o.Geometry.Coordinate.Y))).ToArray
                         End Using
                     End Function
        Dim sForms As String() = {"{FeatureType:""Point""},", "[", "]"}
        Dim sRoots As String() = {sStore, NewFolder("acf_export")}
        File.Copy(Path.Combine(sStore, "KportalHostedPostGIS.postgisconnection"), Path.Combine(sRoots(1), "KportalHostedPostGIS.postgisconnection"))
        For Each sRoot In sRoots
            Directory.CreateDirectory(Path.Combine(sRoot, "Forms"))
            File.WriteAllLines(Path.Combine(sRoot, "Forms", sClass & ".JSN"), sForms)
            File.WriteAllLines(Path.Combine(sRoot, "Forms", sIrish & ".JSN"), sForms)
        Next

        ' British National Grid by default
        Assert.Equal(0, RunProgram(ProgramPath("008_selnoNia", "selnoNia"), "K-" & sCompany & " | PublishToCarto | " & sRoots(0) & " | featclass='" & sClass & "' | kglobal.tblasset", sHome))
        Assert.Equal({"PROJCS[""British_National_Grid""", "L1 530043 180358", "G1 530000 180000"}, Points(sRoots(0), sClass))

        File.AppendAllText(Path.Combine(sHome, "Daldarix", sCompany & " DaldaRix", "settings.txt"), "GPSPROJECTION=ITM" & vbCrLf)
        Assert.Equal(0, RunProgram(ProgramPath("008_selnoNia", "selnoNia"), "K-" & sCompany & " | PrepareForExport | " & sRoots(1) & " |  AND featclass='" & sIrish & "' ORDER BY gid | kglobal.tblasset", sHome))
        Assert.Equal({"PROJCS[""IRENET95_Irish_Transverse_Mercator""", "D1 715827 734698", "G2 715000 734000"}, Points(sRoots(1), sIrish))
    End Sub

End Class
