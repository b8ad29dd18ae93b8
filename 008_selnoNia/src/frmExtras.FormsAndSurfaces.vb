Imports System.IO
Imports System.Web.Script.Serialization

Partial Public Class frmExtras
    Inherits System.Windows.Forms.Form

    Friend WithEvents lnkESBHistory As System.Windows.Forms.LinkLabel
    Friend WithEvents lblGullyHistory As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel2 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel3 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel4 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel5 As System.Windows.Forms.LinkLabel
    Friend WithEvents lnkBuildArchive As System.Windows.Forms.LinkLabel
    Friend WithEvents lnkManualWMS As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel6 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel7 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel8 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel9 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel10 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel11 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel12 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel13 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel14 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel15 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel16 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel17 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel18 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel19 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel20 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel21 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel22 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel23 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel24 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel25 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel26 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel27 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel28 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel29 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel30 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel31 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel32 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel33 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel34 As System.Windows.Forms.LinkLabel

    Public Sub New()
        InitializeComponent()
        AddHandler Me.Load, AddressOf frmExtras_Load
    End Sub

    ''' <summary>
    ''' BuildESBArchive hands the folder to BuildBRIRERAArchive unchanged, so both archive kinds are
    ''' built by the same routine.
    ''' </summary>
    Private Sub BuildESBArchive(sFolder As String)
        BuildBRIRERAArchive(sFolder)
    End Sub

    ''' <summary>A form definition as a tab-separated table beside it (one row per field), for editing in Excel.</summary>
    Private Sub JSNToTXT(sJSN As String)
        ' The order of these keys fixes the column order, and the joined keys become the header
        ' row written first.
        Dim sKeys As String() = {"FieldName", "FieldType", "FieldLength", "Default", "ListEntries"}
        Dim sRows As New List(Of String) From {String.Join(vbTab, sKeys)}
        For Each sLine As String In File.ReadAllLines(sJSN)
            ' Only lines that yield a FieldName become rows, so brackets, braces and form-level
            ' lines are dropped.
            If ExtractJSONfield("FieldName", sLine) <> "" Then sRows.Add(String.Join(vbTab, sKeys.Select(Function(k) ExtractJSONfield(k, sLine))))
        Next
        ' The table is written beside the form, with the extension replaced by .TXT, and
        ' overwrites any earlier export.
        File.WriteAllLines(Path.ChangeExtension(sJSN, ".TXT"), sRows)
    End Sub

    Private Sub LinkLabel27_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel27.LinkClicked
        Dim sXLS As String = InputBox("Enter Asset Dictionary XLS")
        If sXLS = "" Then Exit Sub
        ' The forms folder defaults to the folder that holds the dictionary.
        Dim sFolder As String = InputBox("Enter Forms Folder", , Path.GetDirectoryName(sXLS))
        If sFolder = "" Then Exit Sub
        ' synoTec, laid out beside the console, converts the dictionary into one JSN form per asset.
        StartNewApp(getAppPath() & "\synoTec.exe", """XLSTOFORMS|" & sXLS & "|" & sFolder & """", True, True, False)
        MessageBox.Show("done")
    End Sub

    ''' <summary>Lists the field lines of a JSN form that lack a FieldName or FieldType.</summary>
    Private Sub LinkLabel28_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel28.LinkClicked
        Dim sJSN As String = InputBox("Enter JSN Form")
        If sJSN = "" Then Exit Sub
        Dim sLines As String() = File.ReadAllLines(sJSN)
        ' The field list is taken to start after the first line that is exactly "[" once trimmed.
        ' iList is -1 when no such line exists.
        Dim iList As Integer = Array.FindIndex(sLines, Function(s) s.Trim = "[")
        ' This query is deferred, so it runs only at sBad.Any and only after the no-list case has
        ' been ruled out. Because Or is not short-circuiting, both fields are always extracted.
        Dim sBad = sLines.Skip(iList + 1).Where(Function(s) s.Trim.StartsWith("{") AndAlso (ExtractJSONfield("FieldName", s) = "" Or ExtractJSONfield("FieldType", s) = ""))
        If iList < 0 Then
            MessageBox.Show("No field list")
        ElseIf sBad.Any Then
            MessageBox.Show("Fields without FieldName or FieldType:" & Environment.NewLine & String.Join(Environment.NewLine, sBad))
        Else
            MessageBox.Show("JSN OK")
        End If
    End Sub

    ''' <summary>K4D total-station observations (CSV) to JFL: the first line is the station, the others observations.</summary>
    Private Sub LinkLabel29_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel29.LinkClicked
        Dim sSource As String = InputBox("Enter K4D Observation File")
        If sSource = "" Then Exit Sub
        ' Lines without a comma, such as blank lines, are dropped before indexing, so index 0 is
        ' the first comma-bearing line rather than the first line of the file.
        Dim sLines As String() = File.ReadAllLines(sSource).Where(Function(s) s.Contains(",")).ToArray
        Dim w As New StreamWriter(Path.ChangeExtension(sSource, ".JFL"))
        For i As Integer = 0 To sLines.Length - 1
            Dim oObs As New TotalStnObs
            oObs.UnPackLine(sLines(i))
            ' Only the first kept line is written as the station. Every later line becomes an
            ' observation.
            w.WriteLine(If(i = 0, oObs.ToStationJSON, oObs.ToObservationJSON))
        Next
        w.Close()
        MessageBox.Show("Done")
    End Sub

    Private Sub LinkLabel30_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel30.LinkClicked
        Dim sCompany As String = InputBox("Enter Company")
        Dim sJFL As String = InputBox("Enter Asset JFL")
        Dim sFeatures As String = InputBox("Enter Asset Classes (comma separated)")
        If sJFL = "" Or sFeatures = "" Then Exit Sub
        ' ChangeExtension with "" keeps the trailing period, so "C:\a\Assets.JFL" becomes
        ' "C:\a\Assets.Surfaced.JFL".
        Dim sNewJFL As String = Path.ChangeExtension(sJFL, "") & "Surfaced.JFL"
        ' The download must come first, because ApplySurfaceTypes reads the OSFeatures.JFL this
        ' call writes beside sNewJFL.
        DownloadAllOSFeatures(sJFL, sNewJFL, sFeatures)
        ApplySurfaceTypes(sCompany, sJFL, sNewJFL, sFeatures, False)
        MessageBox.Show("Done")
    End Sub

#Region "Surface types"
    ''' <summary>
    ''' Both the downloader and ApplySurfaceTypes derive the areas file from sNewJFL, so they meet
    ''' only when given the same new JFL path.
    ''' </summary>
    Private Function OSFeaturesJFL(sNewJFL As String) As String
        Return Path.GetDirectoryName(sNewJFL) & "\OSFeatures.JFL"
    End Function

    Private Function isOfClasses(sLine As String, sFeatures As String) As Boolean
        ' The list and the class are wrapped in commas so that only whole entries match.
        ' "Gully,Manhole" matches "Manhole" but not "Man", and an entry written with a space after
        ' its comma never matches.
        Return ("," & sFeatures & ",").Contains("," & ExtractJSONfield("_CLASS", sLine) & ",")
    End Function

    ''' <summary>
    ''' Downloads the OS topography areas covering the assets of the given classes (OS Features API, WFS in
    ''' British National Grid; address and key from the settings OSFEATURESURL and OSAPIKEY) into
    ''' OSFeatures.JFL beside the new JFL, one polygon per area with its DescriptiveGroup as SurfaceType.
    ''' </summary>
    Friend Sub DownloadAllOSFeatures(sJFL As String, sNewJFL As String, sFeatures As String)
        Dim oPts As New List(Of pelritoMaths.dPT3d)
        For Each sLine As String In File.ReadAllLines(sJFL)
            ' Every vertex of every matching asset is collected into one list, so the box below
            ' spans all of them together.
            If isOfClasses(sLine, sFeatures) Then pelritoMaths.WKTtoPTS(ExtractJSONfield("_GEOM", sLine), oPts)
        Next
        ' With no matching geometry, nothing is downloaded and no areas file is written.
        If oPts.Count = 0 Then Exit Sub
        Dim oBox As pelritoMaths.dRECT3d = pelritoMaths.GetNodeListRectangle(oPts)
        Dim sURL As String = GetConfigSetting("OSFEATURESURL")
        If sURL = "" Then sURL = "https://api.os.uk/features/v1/wfs"
        ' The box corners are rounded to whole units. Results come in pages of 100.
        sURL &= "?service=wfs&version=2.0.0&request=GetFeature&typeNames=Topography_TopographicArea&outputFormat=GEOJSON&srsName=EPSG:27700&count=100" &
            "&bbox=" & String.Join(",", {oBox.pLL.X, oBox.pLL.Y, oBox.pUR.X, oBox.pUR.Y}.Select(Function(d) d.ToString("0"))) & ",EPSG:27700&key=" & GetConfigSetting("OSAPIKEY")
        Dim sAreas As New List(Of String)
        Dim oReader As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
        Using oWeb As New Net.WebClient
            Do
                ' startIndex is the number of areas collected so far, so each request asks for the
                ' next page. For 230 areas, the requests start at 0, 100 and 200.
                Dim oFeatures As Object() = oReader.DeserializeObject(oWeb.DownloadString(sURL & "&startIndex=" & sAreas.Count))("features")
                For Each oFeature As Object In oFeatures
                    Dim sRing As String = ""
                    ' Only the first ring of each GeoJSON polygon, its outer boundary, is used.
                    ' Holes are ignored.
                    For Each oXY As Object In oFeature("geometry")("coordinates")(0)
                        sRing &= "," & oXY(0).ToString & " " & oXY(1).ToString
                    Next
                    ' Each vertex is prefixed with a comma, and Substring(1) strips the leading
                    ' one.
                    sAreas.Add("{" & mkJSONpair("_FOID", oFeature("properties")("TOID")) & "," & mkJSONpair("_CLASS", "OSArea") & "," &
                               mkJSONpair("_GEOM", "POLYGON((" & sRing.Substring(1) & "))") & "," & mkJSONpair("SurfaceType", oFeature("properties")("DescriptiveGroup")) & "}")
                Next
                ' A short page marks the end. When the total is an exact multiple of 100, one
                ' extra request returns an empty page.
                If oFeatures.Length < 100 Then Exit Do
            Loop
        End Using
        File.WriteAllLines(OSFeaturesJFL(sNewJFL), sAreas)
    End Sub

    ''' <summary>
    ''' Writes the JFL again as the new JFL, each asset of the given classes with the SurfaceType of the OS
    ''' area it lies in. Assets rebuilt from project data (bAssets) get a job header of the company.
    ''' </summary>
    Friend Sub ApplySurfaceTypes(sCompany As String, sJFL As String, sNewJFL As String, sFeatures As String, bAssets As Boolean)
        Dim oAreas As New List(Of Tuple(Of List(Of pelritoMaths.dPT3d), String))
        ' Without an areas file the area list stays empty, and the asset lines are copied through
        ' with no SurfaceType change.
        If File.Exists(OSFeaturesJFL(sNewJFL)) Then
            For Each sArea As String In File.ReadAllLines(OSFeaturesJFL(sNewJFL))
                Dim oRing As New List(Of pelritoMaths.dPT3d)
                pelritoMaths.WKTtoPTS(ExtractJSONfield("_GEOM", sArea), oRing)
                oAreas.Add(Tuple.Create(oRing, ExtractJSONfield("SurfaceType", sArea)))
            Next
        End If
        Dim sLines As New List(Of String)
        ' The header, when requested, is always the first output line. LinkLabel30 passes False,
        ' so no header is written from there.
        If bAssets Then sLines.Add(frmMaster.mkJobHeader(Path.GetFileNameWithoutExtension(sNewJFL), "System", sCompany))
        For Each sLine As String In File.ReadAllLines(sJFL)
            If isOfClasses(sLine, sFeatures) Then
                Dim oPts As New List(Of pelritoMaths.dPT3d)
                pelritoMaths.WKTtoPTS(ExtractJSONfield("_GEOM", sLine), oPts)
                ' A point asset is tested at its own position. Any longer geometry is tested at
                ' the point PolyLineMidPoint returns.
                Dim ptAt As pelritoMaths.dPT3d = If(oPts.Count = 1, oPts(0), pelritoMaths.PolyLineMidPoint(oPts))
                ' Areas are searched in file order, so where areas overlap, the first one listed
                ' wins.
                Dim oArea = oAreas.FirstOrDefault(Function(a) pelritoMaths.PointInActualPolygon(ptAt, a.Item1))
                ' An asset inside no area keeps whatever SurfaceType it already had.
                If oArea IsNot Nothing Then sLine = UpdateJSONField("SurfaceType", oArea.Item2, sLine)
            End If
            ' Every input line is written, matching or not, in its original order.
            sLines.Add(sLine)
        Next
        File.WriteAllLines(sNewJFL, sLines)
    End Sub
#End Region

End Class
