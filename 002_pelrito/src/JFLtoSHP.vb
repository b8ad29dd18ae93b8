Imports System.IO
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf.Fields

''' <summary>
''' Converts job files to ESRI shapefiles (.SHP, .SHX, .DBF, .PRJ) and back, through
''' NetTopologySuite.IO.Esri.Shapefile.
''' </summary>
Public Class JFLtoSHP

    Private _bDuplicateFOID As Boolean = False
    Private _sCompanyName As String = ""

    ''' <summary>DUPLICATEFOIDONIMOPRT: an id taken from the IMPORTCSVFOIDFIELD attribute also stays a field;
    ''' COMPANYNAME: put in front of every imported id.</summary>
    Public Sub SetSetting(sSetting As String, sVal As String)
        Select Case sSetting.ToUpper
            Case "DUPLICATEFOIDONIMOPRT" : _bDuplicateFOID = (sVal.ToUpper = "TRUE")
            Case "COMPANYNAME" : _sCompanyName = sVal
        End Select
    End Sub

    ''' <summary>The .PRJ text for the GPSPROJECTION setting: ITM, else British National Grid.</summary>
    Private Shared Function Projection() As String
        If pelritoUtils.GetConfigSetting("GPSPROJECTION").ToUpper = "ITM" Then
            Return "PROJCS[""IRENET95_Irish_Transverse_Mercator"",GEOGCS[""GCS_IRENET95"",DATUM[""D_IRENET95"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",600000.0],PARAMETER[""False_Northing"",750000.0],PARAMETER[""Central_Meridian"",-8.0],PARAMETER[""Scale_Factor"",0.99982],PARAMETER[""Latitude_Of_Origin"",53.5],UNIT[""Meter"",1.0]]"
        End If
        Return "PROJCS[""British_National_Grid"",GEOGCS[""GCS_OSGB_1936"",DATUM[""D_OSGB_1936"",SPHEROID[""Airy_1830"",6377563.396,299.3249646]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",400000.0],PARAMETER[""False_Northing"",-100000.0],PARAMETER[""Central_Meridian"",-2.0],PARAMETER[""Scale_Factor"",0.9996012717],PARAMETER[""Latitude_Of_Origin"",49.0],UNIT[""Meter"",1.0]]"
    End Function

    ''' <summary>
    ''' Writes one shapefile set per class into sFolder, named [class] (a class holding more than one
    ''' geometry kind gets [class]_Point/_Line/_Area). Attributes are FOID (the _FOID) and the fields; with bUseForms
    ''' a class that has a form gets its form's fields (Numeric as numbers, FieldLength as width), and with
    ''' SKIPEXPORTIFNOFORM=1 a class without a form is left out. A record in latitude/longitude is written in the
    ''' GPSPROJECTION grid the .PRJ names. Returns the number of features written.
    ''' </summary>
    Public Function ConvertJFLtoSHP(sJFL As String, sFolder As String, bUseForms As Boolean) As Integer
        Directory.CreateDirectory(sFolder)
        Dim bSkipNoForm As Boolean = pelritoUtils.GetConfigSetting("SKIPEXPORTIFNOFORM") = "1"
        Dim lItems = JFLtoASCII.ReadRecords(sJFL).Where(Function(s) pelritoUtils.ExtractJSONfield("_GEOM", s) <> "").
            Select(Function(s) New With {.Rec = s, .Cls = pelritoUtils.ExtractJSONfield("_CLASS", s), .Geom = JFLtoASCII.ReadGeom(pelritoUtils.ExtractJSONfield("_GEOM", s))}).ToList
        Dim iCount As Integer = 0
        Dim oGrid As New UKCoordSys
        oGrid.SetCoordSystem(If(pelritoUtils.GetConfigSetting("GPSPROJECTION").ToUpper = "ITM", 3, 4), "")
        For Each oClass In lItems.GroupBy(Function(o) o.Cls)
            Dim lForm As List(Of String) = If(bUseForms, JFLtoASCII.FormFieldLines(oClass.Key), Nothing)
            If bUseForms And bSkipNoForm And lForm Is Nothing Then Continue For
            Dim lKinds = oClass.GroupBy(Function(o) JFLtoASCII.KindName(o.Geom)).ToList
            For Each oKind In lKinds
                Dim lRecs As List(Of String) = oKind.Select(Function(o) o.Rec).ToList
                ' field name in the job file -> dBASE field (_FOID as FOID, spaces as "_", cut to 10 characters, kept unique)
                Dim lNames As New List(Of String) From {"_FOID"}
                If lForm Is Nothing Then
                    lNames.AddRange(JFLtoASCII.AllFieldNames(lRecs).Where(Function(s) Not s.StartsWith("_")))
                Else
                    lNames.AddRange(lForm.Select(Function(s) pelritoUtils.ExtractJSONfield("FieldName", s)))
                End If
                Dim lFields As New List(Of DbfField)
                For Each sName In lNames
                    Dim sClean As String = sName.TrimStart("_"c).Replace(" ", "_")
                    Dim sDbf As String = Left(sClean, 10)
                    Dim n As Integer = 1
                    While lFields.Any(Function(f) f.Name.ToUpper = sDbf.ToUpper)
                        sDbf = Left(sClean, 8) & n.ToString("00") : n += 1
                    End While
                    Dim sFormLine As String = If(lForm Is Nothing, "", lForm.FirstOrDefault(Function(s) pelritoUtils.ExtractJSONfield("FieldName", s) = sName))
                    Dim iLen As Integer = pelritoUtils.ToInt(pelritoUtils.ExtractJSONfield("FieldLength", sFormLine))
                    If pelritoUtils.ExtractJSONfield("FieldType", sFormLine) = "Numeric" Then
                        lFields.Add(New DbfNumericDoubleField(sDbf))
                    Else
                        If iLen <= 0 Then iLen = Math.Max(1, lRecs.Max(Function(s) pelritoUtils.ExtractJSONfield(sName, s).Length))
                        lFields.Add(New DbfCharacterField(sDbf, Math.Min(iLen, 254)))
                    End If
                Next
                Dim sKind As String = oKind.Key
                Dim sBase As String = sFolder & "\" & oClass.Key & If(lKinds.Count > 1, "_" & sKind, "")
                Dim oType As ShapeType = If(sKind = "Point", ShapeType.Point, If(sKind = "Line", ShapeType.PolyLine, ShapeType.Polygon))
                Dim oOptions As New Shapefiles.Writers.ShapefileWriterOptions(oType, lFields.ToArray) With {.Projection = Projection()}
                Using fsShp = File.Create(sBase & ".SHP"), fsShx = File.Create(sBase & ".SHX"), fsDbf = File.Create(sBase & ".DBF"), fsPrj = File.Create(sBase & ".PRJ")
                    Using oWriter = Shapefile.OpenWrite(fsShp, fsShx, fsDbf, fsPrj, oOptions)
                        For Each o In oKind
                            For k As Integer = 0 To lNames.Count - 1
                                Dim sVal As String = pelritoUtils.ExtractJSONfield(lNames(k), o.Rec)
                                If TypeOf lFields(k) Is DbfNumericDoubleField Then
                                    lFields(k).Value = If(sVal = "", Nothing, CObj(pelritoUtils.ToDouble(sVal)))
                                Else
                                    lFields(k).Value = Left(sVal, lFields(k).Length)
                                End If
                            Next
                            oWriter.Geometry = InGrid(o.Geom, oGrid)
                            oWriter.Write()
                            iCount += 1
                        Next
                    End Using
                End Using
            Next
        Next
        Return iCount
    End Function

    ''' <summary>A geometry in the .PRJ's grid: latitude/longitude (X below 180) goes through the quick conversion,
    ''' grid coordinates stay.</summary>
    Private Shared Function InGrid(g As Geometry, oGrid As UKCoordSys) As Geometry
        If g.IsEmpty OrElse g.Coordinate.X >= 180 Then Return g
        Dim gGrid As Geometry = g.Copy
        For Each c As Coordinate In gGrid.Coordinates
            Dim dE, dN, dZ As Double
            oGrid.LatLngAltToENZ(c.Y, c.X, 0, dE, dN, dZ)
            c.X = dE
            c.Y = dN
        Next
        gGrid.GeometryChanged()
        Return gGrid
    End Function

    ''' <summary>
    ''' Reads a shapefile (its .DBF/.PRJ beside it, same case of extension) into a job file. The class is
    ''' the attribute named by SHPFEATUREFIELD, else the file name. The id is the attribute named by
    ''' IMPORTCSVFOIDFIELD (moved out of the fields unless DUPLICATEFOIDONIMOPRT), else FOID, else file
    ''' name and number; COMPANYNAME goes in front. A geographic .PRJ has its coordinates turned into
    ''' eastings/northings unless MAINTAINSHPLATLNG=1. Multi-part shapes keep their first part.
    ''' </summary>
    Public Function ConvertSHPtoJFL(sSHP As String, sJFL As String, sUser As String) As Boolean
        Dim bUpper As Boolean = Path.GetExtension(sSHP) = Path.GetExtension(sSHP).ToUpper
        Dim sPRJ As String = Path.ChangeExtension(sSHP, If(bUpper, ".PRJ", ".prj"))
        Dim bLatLng As Boolean = File.Exists(sPRJ) AndAlso File.ReadAllText(sPRJ).TrimStart.StartsWith("GEOGCS") AndAlso pelritoUtils.GetConfigSetting("MAINTAINSHPLATLNG") <> "1"
        Dim sClassField As String = pelritoUtils.GetConfigSetting("SHPFEATUREFIELD")
        Dim sFOIDField As String = pelritoUtils.GetConfigSetting("IMPORTCSVFOIDFIELD")
        Dim sName As String = Path.GetFileNameWithoutExtension(sSHP)
        Dim oConvert As New JFLtoASCII
        Dim lOut As New List(Of String) From {JFLtoASCII.MkHeader(sJFL, sUser, _sCompanyName)}
        Using fsShp = File.OpenRead(sSHP), fsDbf = File.OpenRead(Path.ChangeExtension(sSHP, If(bUpper, ".DBF", ".dbf")))
            For Each oFeature In Shapefile.ReadAllFeatures(fsShp, fsDbf)
                Dim dAttr As New Dictionary(Of String, String)
                For Each sAttr In oFeature.Attributes.GetNames
                    dAttr(sAttr) = If(oFeature.Attributes(sAttr), "").ToString.Trim
                Next
                Dim g As Geometry = oFeature.Geometry.GetGeometryN(0)
                Dim lPts As List(Of Coordinate) = JFLtoASCII.Vertices(g).ToList
                If bLatLng Then
                    lPts = lPts.Select(Function(c) oConvert.quickLatLngtoEN(New pelritoMaths.dPT3d(c.X, c.Y, 0))).
                        Select(Function(p) CType(New CoordinateZ(p.X, p.Y, p.Z), Coordinate)).ToList
                End If
                Dim sKind As String = JFLtoASCII.KindName(g).ToUpper.Replace("LINE", "LINESTRING").Replace("AREA", "POLYGON")
                Dim sClass As String = If(sClassField <> "" AndAlso dAttr.ContainsKey(sClassField), dAttr(sClassField), sName)
                Dim sFOID As String = sName & "-" & lOut.Count
                If sFOIDField <> "" AndAlso dAttr.ContainsKey(sFOIDField) Then
                    sFOID = dAttr(sFOIDField)
                    If Not _bDuplicateFOID Then dAttr.Remove(sFOIDField)
                ElseIf dAttr.ContainsKey("FOID") Then
                    sFOID = dAttr("FOID")
                    dAttr.Remove("FOID")
                End If
                If _sCompanyName <> "" Then sFOID = _sCompanyName & "-" & sFOID
                lOut.Add(JFLtoASCII.MkRecord(sFOID, sClass, JFLtoASCII.MkWKT(sKind, lPts), dAttr))
            Next
        End Using
        File.WriteAllLines(sJFL, lOut)
        Return lOut.Count > 1
    End Function

End Class
