Imports selnoNia

''' <summary>
''' The surface-type jobs, the frmExtras link "Apply Surface Types" and the console's action line
''' SurfaceTypeApplication: each asset of the given classes takes the DescriptiveGroup of the OS topography area it
''' lies in, asked of the OS features stand-in on 127.0.0.1:8091 (setting OSFEATURESURL), whose areas the test writes
''' into the file the stand-in reads (.ci/servers.sh).
''' </summary>
Public Class SurfaceTypeTests

    Private Const AREAS As String = "/tmp/os_features_areas.geojson"
    Private Const SERVICE As String = "http://127.0.0.1:8091/features/v1/wfs"

    ''' <summary>
    ''' A road and a path side by side (British National Grid), one far off; a job of a gully on the road, a kerb
    ''' across the path and a gully beyond both.
    ''' </summary>
    Private Shared Function WriteAreasAndJob(sFolder As String) As String
        File.WriteAllText(AREAS, "{""type"":""FeatureCollection"",""features"":[" & String.Join(",",
            {Area("osgb1", "Road Or Track", 400000, 300000), Area("osgb2", "Path", 400100, 300000), Area("osgb3", "Building", 500000, 300000)}) & "]}")
        Dim sJFL As String = Path.Combine(sFolder, "Street.JFL")
        File.WriteAllLines(sJFL, {"{NAME:""Street"",USER:""bob""},",
            "{_FOID:""G1"",_CLASS:""Gully"",_GEOM:""POINT(400050 300050 0)"",Depth:""1.2""},",
            "{_FOID:""K1"",_CLASS:""Kerb"",_GEOM:""LINESTRING(400120 300020 0,400180 300080 0)"",SurfaceType:""Grass""},",
            "{_FOID:""G2"",_CLASS:""Gully"",_GEOM:""POINT(400150 300150 0)"",SurfaceType:""Unknown""},"})
        Return sJFL
    End Function

    ''' <summary>A 100 m square area with its lower-left corner at x,y.</summary>
    Private Shared Function Area(sTOID As String, sGroup As String, x As Integer, y As Integer) As String
        Return "{""type"":""Feature"",""geometry"":{""type"":""Polygon"",""coordinates"":[[[" & x & "," & y & "],[" & x + 100 & "," & y & "],[" &
            x + 100 & "," & y + 100 & "],[" & x & "," & y + 100 & "],[" & x & "," & y & "]]]},""properties"":{""TOID"":""" & sTOID & """,""DescriptiveGroup"":""" & sGroup & """}}"
    End Function

    Private Shared Sub AssertSurfaced(sJFL As String, sNewJFL As String)
        Dim sLines() As String = File.ReadAllLines(sNewJFL)
        Assert.Equal(File.ReadAllLines(sJFL)(0), sLines(0))
        Assert.Equal({"G1=Road Or Track", "K1=Path", "G2=Unknown"}, sLines.Skip(1).Select(Function(s) F("_FOID", s) & "=" & F("SurfaceType", s)))
        Assert.Equal("1.2", F("Depth", sLines(1)))
    End Sub

    <Fact>
    Public Sub ApplySurfaceTypesLink_GivesEachAssetItsAreasSurfaceType()
        Dim sJFL As String = WriteAreasAndJob(NewFolder("surface_link"))
        pelritoUtils.SetConfigSetting("OSFEATURESURL", SERVICE)

        Using f As New frmExtras
            f.Show()
            Assert.Equal({"Done"}, ClickLink(f, "LinkLabel30", "TEST", sJFL, "Gully,Kerb"))
        End Using

        AssertSurfaced(sJFL, Path.ChangeExtension(sJFL, "") & "Surfaced.JFL")
    End Sub

    <Fact>
    Public Sub SurfaceTypeApplicationLine_GivesEachAssetItsAreasSurfaceType()
        Dim sFolder As String = NewFolder("surface_line")
        Dim sJFL As String = WriteAreasAndJob(sFolder)
        Dim sHome As String = NewFolder("surface_home")
        Directory.CreateDirectory(Path.Combine(sHome, "Daldarix"))
        File.WriteAllText(Path.Combine(sHome, "Daldarix", "settings.txt"), "OSFEATURESURL=" & SERVICE)
        Dim sNewJFL As String = Path.Combine(sFolder, "out", "Street.JFL")

        Assert.Equal(0, RunProgram(ProgramPath("008_selnoNia", "selnoNia"), "K-TEST | SurfaceTypeApplication | " & sJFL & " | " & sNewJFL & " | Gully,Kerb", sHome))

        AssertSurfaced(sJFL, sNewJFL)
        Assert.Equal(2, File.ReadAllLines(Path.Combine(sFolder, "out", "OSFeatures.JFL")).Length)
    End Sub

End Class
