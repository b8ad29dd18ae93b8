Imports NPOI.HSSF.UserModel

''' <summary>The frmExtras tools of frmExtras.FormsAndSurfaces.vb, each through its link click on files the test writes.</summary>
Public Class ExtrasFormsAndSurfacesTests

    <Fact>
    Public Sub LinkLabel27_XLStoJSN_SynoTecWritesAFormPerDictionaryAsset()
        ' the console's build lays synoTec beside the console (LayOutPrograms); the link starts it from beside the running exe
        For Each sFile As String In {"synoTec.exe", "synoTec.exe.config"}
            ' Copies the program and its config next to the running test assembly, overwriting any
            ' earlier copies, so the link can start it from there.
            File.Copy(Path.Combine(Path.GetDirectoryName(ProgramPath("007_synoTec", "synoTec")), sFile), Path.Combine(pelritoUtils.getAppPath(), sFile), True)
        Next
        Dim sDir As String = NewFolder("x27")
        Dim wb As New HSSFWorkbook()
        Dim ws = wb.CreateSheet("Dictionary")
        ' A row starting "ASSET DICTIONARY - n - name" opens a new form. Each following row is
        ' name|type||length, with the third column blank.
        Dim sRows() As String = {"ASSET DICTIONARY - 3 - Gully", "Height|Integer||5", "ASSET DICTIONARY - 4 - Road Sign / Post", "Colour|Text||10", "Plate|Text||20"}
        For r As Integer = 0 To sRows.Length - 1
            Dim row = ws.CreateRow(r), sCells() As String = sRows(r).Split("|"c)
            For c As Integer = 0 To sCells.Length - 1
                ' Empty cells are never created, so column 2 stays blank in the sheet.
                If sCells(c) <> "" Then row.CreateCell(c).SetCellValue(sCells(c))
            Next
        Next
        Using fs As New FileStream(sDir & "/dict.xls", FileMode.Create)
            wb.Write(fs)
        End Using
        Assert.Equal({"done"}, ClickExtras("LinkLabel27", sDir & "/dict.xls", sDir))
        Dim sFields As Func(Of String, String()) = Function(sJSN) File.ReadAllLines(sDir & "/" & sJSN).Where(Function(s) F("FieldName", s) <> "").ToArray
        ' An Integer type is expected to become Numeric, and the fourth column becomes
        ' FieldLength.
        Assert.Equal({"{FieldName:""Height"",FieldType:""Numeric"",FieldLength:""5""},"}, sFields("Gully.JSN"))
        ' The "Road Sign / Post" heading is expected to produce Road_Sign.JSN, holding both of its
        ' fields in row order.
        Assert.Equal({"Colour", "Plate"}, sFields("Road_Sign.JSN").Select(Function(s) F("FieldName", s)))
    End Sub

    <Fact>
    Public Sub LinkLabel28_ValidateJSN_ListsFieldLinesWithoutNameOrType()
        Dim sDir As String = NewFolder("x28")
        File.WriteAllLines(sDir & "/good.JSN", {"{FeatureType:""Point""},", "[", "{FieldName:""Cover"",FieldType:""Text""},", "{FieldName:""Depth"",FieldType:""Numeric""},", "]"})
        File.WriteAllLines(sDir & "/bad.JSN", {"{FeatureType:""Point""},", "[", "{FieldName:""Cover"",FieldType:""Text""},", "{FieldName:""Depth""},", "{FieldType:""List""},", "]"})
        Assert.Equal({"JSN OK"}, ClickExtras("LinkLabel28", sDir & "/good.JSN"))
        ' The bad file has two faulty lines: Depth lacks a type and the List field lacks a name.
        ' Both are expected under one heading, joined by newlines, in file order.
        Assert.Equal({"Fields without FieldName or FieldType:" & Environment.NewLine & "{FieldName:""Depth""}," & Environment.NewLine & "{FieldType:""List""},"},
                     ClickExtras("LinkLabel28", sDir & "/bad.JSN"))
    End Sub

    <Fact>
    Public Sub LinkLabel29_K4DObservations_FirstLineTheStationTheRestObservations()
        Dim sDir As String = NewFolder("x29")
        ' fields: 0 point, 1 code, 2 GPS week, 4 seconds, 19-21 easting, northing, height
        Dim sObs As Func(Of String, String, String, String) = Function(sCode, sSec, sENZ) String.Join(",", {"P" & sCode, sCode, "2200", "", sSec, "", "1", "12.5", "", "", "100", "", "100", "", "", "", "", "", "", sENZ})
        ' The first line is the base station, and the blank line must be skipped. The observations
        ' are 3600 s and 3660 s, expected below as 01:00:00 and 01:01:00, 60 s apart.
        File.WriteAllLines(sDir & "/obs.csv", {sObs("BASE", "3600", "1,2,3"), "", sObs("T1", "3600", "523400.5,273420.25,51.125"), sObs("T2", "3660", "523410,273430,52")})
        Assert.Equal({"Done"}, ClickExtras("LinkLabel29", sDir & "/obs.csv"))
        Dim sLines() As String = File.ReadAllLines(sDir & "/obs.JFL")
        Assert.Equal({"Station", "Observation", "Observation"}, sLines.Select(Function(s) F("_CLASS", s)))
        Assert.Equal({"K-4D-STN-BASE", "K-4D-T1-6378212520000", "K-4D-T2-6378212526000"}, sLines.Select(Function(s) F("_FOID", s)))
        Assert.Equal({"06/03/2022 01:00:00", "06/03/2022 01:00:00", "06/03/2022 01:01:00"}, sLines.Select(Function(s) F("_EDITTED", s)))
        Assert.Equal({"BASE", "T1", "PT1", "0.000"}, {F("StnName", sLines(0)), F("ObsName", sLines(1)), F("ObsID", sLines(1)), F("dToT", sLines(1))})
        ' the station at its fixed reference point, each observation where its line puts it
        Dim pts As List(Of pelritoMaths.dPT3d) = sLines.Select(Function(s) New pelritoMaths.dPT3d(F("_GEOM", s))).ToList
        ' The station is not expected at its line's 1,2,3 but at a fixed reference point. Each
        ' observation sits at the easting, northing and height from its own line.
        Assert.Equal({523379.505, 523400.5, 523410.0}, pts.Select(Function(p) p.X))
        Assert.Equal({273415.503, 273420.25, 273430.0}, pts.Select(Function(p) p.Y))
        Assert.Equal({50.0, 51.125, 52.0}, pts.Select(Function(p) p.Z))
    End Sub

End Class
