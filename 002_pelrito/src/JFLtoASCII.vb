Imports System.IO
Imports System.Globalization
Imports System.Text
Imports NetTopologySuite.Geometries
Imports <xmlns="http://www.opengis.net/kml/2.2">

''' <summary>
''' Converts job files to and from other formats. A job file (JFL) holds one record per line,
''' {_FOID:"..",_CLASS:"..",_GEOM:"WKT",Field:"value",...}, and its first line is the job header (a line
''' without _CLASS). Coordinates are eastings/northings; KML and GeoJSON get WGS84 through UKCoordSys,
''' set up from the GPSCOORDSYS setting the way the desktop converter does.
''' </summary>
Public Class JFLtoASCII

    Private _bExportToFormSpec As Boolean = False
    Private _bIgnoreDXFText As Boolean = False
    Private _bSingleCADLayer As Boolean = False
    Private _bAppendDXFGeomType As Boolean = False
    Private _sCompany As String = ""
    Private _oQuickCoordSys As UKCoordSys = Nothing

    ''' <summary>Keys: EXPORTTOFORMSPEC (CSV columns follow each class's form), IGNOREDXFTEXT, SINGLECADLAYER
    ''' (every DXF entity goes to class CADLayer), APPENDDXFGEOMTYPE (_Point/_Line/_Area added to the DXF
    ''' class) and IIS (the company written into the header of imported jobs).</summary>
    Public Sub SetConversionSetting(sSetting As String, sVal As String)
        Dim bOn As Boolean = (sVal.ToUpper = "TRUE")
        Select Case sSetting.ToUpper
            Case "EXPORTTOFORMSPEC" : _bExportToFormSpec = bOn
            Case "IGNOREDXFTEXT" : _bIgnoreDXFText = bOn
            Case "SINGLECADLAYER" : _bSingleCADLayer = bOn
            Case "APPENDDXFGEOMTYPE" : _bAppendDXFGeomType = bOn
            Case "IIS" : _sCompany = sVal
        End Select
    End Sub

#Region "Shared helpers (also used by JFLtoSHP, JFLtoGRP and clsJFLtoOLE)"

    ''' <summary>The records of a job file: every line with a _CLASS.</summary>
    Friend Shared Function ReadRecords(sJFL As String) As List(Of String)
        Return File.ReadAllLines(sJFL).Where(Function(s) pelritoUtils.ExtractJSONfield("_CLASS", s) <> "").ToList
    End Function

    ''' <summary>Field names of all records in first-seen order, after the given leading names.</summary>
    Friend Shared Function AllFieldNames(lRecs As IEnumerable(Of String), ParamArray sFirst() As String) As List(Of String)
        Dim lNames As New List(Of String)(sFirst)
        For Each sRec In lRecs
            For Each sName In pelritoUtils.ExtractJSONFieldNames(sRec)
                If Not lNames.Contains(sName) Then lNames.Add(sName)
            Next
        Next
        Return lNames
    End Function

    ''' <summary>The field lines ({FieldName:..,FieldType:..}) of a class's form, or Nothing if it has no form.</summary>
    Friend Shared Function FormFieldLines(sClass As String) As List(Of String)
        Dim sForm As String = pelritoUtils.GetFormFilePath(sClass)
        If Not File.Exists(sForm) Then Return Nothing
        Return File.ReadAllLines(sForm).Where(Function(s) pelritoUtils.ExtractJSONfield("FieldName", s) <> "").ToList
    End Function

    ''' <summary>A job header: the job (file) name, user and company.</summary>
    Friend Shared Function MkHeader(sJFL As String, sUser As String, sCompany As String) As String
        Return pelritoUtils.mkExtendedJobHeader(Path.GetFileNameWithoutExtension(sJFL), "", sUser, sCompany, "", "", "")
    End Function

    ''' <summary>A record line: _FOID, _CLASS, _GEOM, then the fields.</summary>
    Friend Shared Function MkRecord(sFOID As String, sClass As String, sGeom As String, lFields As IEnumerable(Of KeyValuePair(Of String, String))) As String
        Return "{" & pelritoUtils.mkJSONpair("_FOID", sFOID) & "," & pelritoUtils.mkJSONpair("_CLASS", sClass) & "," & pelritoUtils.mkJSONpair("_GEOM", sGeom) &
            String.Concat(lFields.Select(Function(kv) "," & pelritoUtils.mkJSONpair(kv.Key, kv.Value))) & "},"
    End Function

    Friend Shared Function Num(d As Double) As String
        Return d.ToString(CultureInfo.InvariantCulture)
    End Function

    Friend Shared Function ReadGeom(sWKT As String) As Geometry
        ' The product's own polygons have one bracket pair and an open ring (pelritoMaths.PolyLinetoWKT).
        If sWKT.StartsWith("POLYGON(") AndAlso Not sWKT.StartsWith("POLYGON((") Then
            Dim lPts As New List(Of pelritoMaths.dPT3d)
            pelritoMaths.WKTtoPTS(sWKT, lPts)
            sWKT = MkWKT("POLYGON", lPts.Select(Function(p) CType(New CoordinateZ(p.X, p.Y, p.Z), Coordinate)).ToList())
        End If
        Return New NetTopologySuite.IO.WKTReader().Read(sWKT)
    End Function

    ''' <summary>The simple parts of a geometry (a multi-geometry gives each member).</summary>
    Friend Shared Function Parts(g As Geometry) As IEnumerable(Of Geometry)
        Return Enumerable.Range(0, g.NumGeometries).Select(Function(i) g.GetGeometryN(i))
    End Function

    ''' <summary>The vertices of a simple part: the point, the line, or a polygon's outer ring.</summary>
    Friend Shared Function Vertices(g As Geometry) As Coordinate()
        If TypeOf g Is Polygon Then Return CType(g, Polygon).Shell.Coordinates
        Return g.Coordinates
    End Function

    ''' <summary>Record WKT as the job files write it: "POINT(x y z)", "LINESTRING(..)", "POLYGON((..))".</summary>
    Friend Shared Function MkWKT(sKind As String, lPts As IList(Of Coordinate)) As String
        Dim lCoords As List(Of Coordinate) = lPts.ToList
        If sKind = "POLYGON" AndAlso Not lCoords.First.Equals2D(lCoords.Last) Then lCoords.Add(lCoords.First)
        Dim sPts As String = String.Join(",", lCoords.Select(Function(c) Num(c.X) & " " & Num(c.Y) & " " & Num(If(Double.IsNaN(c.Z), 0, c.Z))))
        If sKind = "POLYGON" Then Return "POLYGON((" & sPts & "))"
        Return sKind & "(" & sPts & ")"
    End Function

    ''' <summary>Point/Line/Area, the feature types of the forms.</summary>
    Friend Shared Function KindName(g As Geometry) As String
        If TypeOf g Is IPuntal Then Return "Point"
        If TypeOf g Is ILineal Then Return "Line"
        Return "Area"
    End Function

    ''' <summary>A converter for GPSCOORDSYS-style names, chosen as the desktop converter does: "75" the Irish
    ''' Grid (index 2), "ITM" Irish Transverse Mercator (3), otherwise the British National Grid through the
    ''' OSTN grid file (1), C:\DaldaRixLOCAL\Resources\OSTN15.TRN or else [Daldarix]\Resources\OSTN02.TRN.</summary>
    Friend Shared Function NewCoordSys(sCoordSys As String) As UKCoordSys
        Dim iIndex As Integer = 1
        If sCoordSys.Contains("75") Then iIndex = 2
        If sCoordSys.Contains("ITM") Then iIndex = 3
        Dim sTRN As String = "C:\DaldaRixLOCAL\Resources\OSTN15.TRN"
        If Not File.Exists(sTRN) Then sTRN = pelritoUtils.GetMyDaldarixFolder() & "\Resources\OSTN02.TRN"
        Dim oCS As New UKCoordSys
        If Not oCS.SetCoordSystem(iIndex, sTRN) Then Throw New FileNotFoundException("No OSTN grid file for the British National Grid", sTRN)
        Return oCS
    End Function

    ''' <summary>Longitude and latitude of a vertex; values that already look like degrees are kept.</summary>
    Friend Shared Function ToLngLat(oCS As UKCoordSys, c As Coordinate) As Double()
        If Math.Abs(c.X) < 180 And Math.Abs(c.Y) < 90 Then Return {c.X, c.Y}
        Dim dLat, dLng, dAlt As Double
        oCS.ENZToLatLngAlt(c.X, c.Y, If(Double.IsNaN(c.Z), 0, c.Z), dLat, dLng, dAlt)
        Return {dLng, dLat}
    End Function

    ''' <summary>Splits a delimited line; fields may be quoted with "" for a quote inside.</summary>
    Friend Shared Function SplitLine(sLine As String, cDelim As Char) As List(Of String)
        Dim lFields As New List(Of String)
        Dim sb As New StringBuilder
        Dim bQuoted As Boolean = False
        For i As Integer = 0 To sLine.Length - 1
            Dim c As Char = sLine(i)
            If c = """"c Then
                If bQuoted AndAlso i + 1 < sLine.Length AndAlso sLine(i + 1) = """"c Then
                    sb.Append(c) : i += 1
                Else
                    bQuoted = Not bQuoted
                End If
            ElseIf c = cDelim And Not bQuoted Then
                lFields.Add(sb.ToString) : sb.Clear()
            Else
                sb.Append(c)
            End If
        Next
        lFields.Add(sb.ToString)
        Return lFields
    End Function

    Friend Shared Function Quote(s As String) As String
        Return """" & s.Replace("""", """""") & """"
    End Function

    ''' <summary>The quick (approximate, no grid file) British National Grid: OSGB36 through the Helmert.</summary>
    Private Function QuickCoordSys() As UKCoordSys
        If _oQuickCoordSys Is Nothing Then _oQuickCoordSys = New UKCoordSys : _oQuickCoordSys.SetCoordSystem(4, "")
        Return _oQuickCoordSys
    End Function

#End Region

#Region "British National Grid <-> WGS84"

    ''' <summary>British National Grid easting/northing/height to X = longitude, Y = latitude (WGS84), Z = the height.</summary>
    Public Function quickENtoLatLng(pt As pelritoMaths.dPT3d) As pelritoMaths.dPT3d
        Dim dLat, dLng, dAlt As Double
        QuickCoordSys.ENZToLatLngAlt(pt.X, pt.Y, pt.Z, dLat, dLng, dAlt)
        Return New pelritoMaths.dPT3d(dLng, dLat, dAlt)
    End Function

    ''' <summary>X = longitude, Y = latitude to easting/northing.</summary>
    Public Function quickLatLngtoEN(pt As pelritoMaths.dPT3d) As pelritoMaths.dPT3d
        Dim dE, dN, dZ As Double
        QuickCoordSys.LatLngAltToENZ(pt.Y, pt.X, pt.Z, dE, dN, dZ)
        Return New pelritoMaths.dPT3d(dE, dN, dZ)
    End Function

#End Region

#Region "CSV"

    ''' <summary>
    ''' One CSV (RFC 4180) of every record: _FOID, _CLASS, _GEOM (WKT) and the fields. With EXPORTTOFORMSPEC
    ''' a class that has a form contributes its form's fields (in form order) instead of its own.
    ''' Every caller passes False for the three flags; no meaning for True is known, so they change nothing.
    ''' </summary>
    Public Function ConvertJFLtoCSV(sJFL As String, sCSV As String, bFlag1 As Boolean, bFlag2 As Boolean, bFlag3 As Boolean, ByRef sError As String) As Boolean
        Try
            Dim lRecs As List(Of String) = ReadRecords(sJFL)
            Dim lCols As New List(Of String) From {"_FOID", "_CLASS", "_GEOM"}
            For Each sRec In lRecs
                Dim lNames As List(Of String) = Nothing
                If _bExportToFormSpec Then
                    Dim lForm = FormFieldLines(pelritoUtils.ExtractJSONfield("_CLASS", sRec))
                    If lForm IsNot Nothing Then lNames = lForm.Select(Function(s) pelritoUtils.ExtractJSONfield("FieldName", s)).ToList
                End If
                If lNames Is Nothing Then lNames = pelritoUtils.ExtractJSONFieldNames(sRec)
                lCols.AddRange(lNames.Where(Function(s) Not lCols.Contains(s)).ToList)
            Next
            Using sw As New StreamWriter(sCSV)
                sw.WriteLine(String.Join(",", lCols.Select(AddressOf Quote)))
                For Each sRec In lRecs
                    sw.WriteLine(String.Join(",", lCols.Select(Function(c) Quote(pelritoUtils.ExtractJSONfield(c, sRec)))))
                Next
            End Using
            Return True
        Catch ex As Exception
            sError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A comma- or tab-separated file with a header row becomes a job file, one record per row, each
    ''' column a field (spaces in names become "_"). The class is the IMPORTCSVFEATURE setting, else the
    ''' row's _CLASS, else the file name; the id is the column named by IMPORTCSVFOIDFIELD, else _FOID,
    ''' else file name and row number. Geometry comes from a _GEOM column, else X/Y(/Z) or
    ''' EASTING/NORTHING columns, else POINT(0 0). The header holds sUser and the IIS company.
    ''' </summary>
    Public Function ConvertCSVtoJFL(sCSV As String, sJFL As String, sUser As String) As Boolean
        Dim sLines() As String = File.ReadAllLines(sCSV)
        If sLines.Length < 2 Then Return False
        Dim cDelim As Char = If(sLines(0).Contains(vbTab), vbTab(0), ","c)
        Dim lHeads As List(Of String) = SplitLine(sLines(0), cDelim).Select(Function(s) s.Trim.Replace(" ", "_")).ToList
        Dim sFeature As String = pelritoUtils.GetConfigSetting("IMPORTCSVFEATURE")
        Dim sFOIDField As String = pelritoUtils.GetConfigSetting("IMPORTCSVFOIDFIELD")
        Dim sName As String = Path.GetFileNameWithoutExtension(sCSV)
        Dim iX As Integer = lHeads.FindIndex(Function(s) s.ToUpper = "X" Or s.ToUpper = "EASTING")
        Dim iY As Integer = lHeads.FindIndex(Function(s) s.ToUpper = "Y" Or s.ToUpper = "NORTHING")
        Dim iZ As Integer = lHeads.FindIndex(Function(s) s.ToUpper = "Z")
        Dim lOut As New List(Of String) From {MkHeader(sJFL, sUser, _sCompany)}
        For iRow As Integer = 1 To sLines.Length - 1
            If sLines(iRow).Trim = "" Then Continue For
            Dim lVals As List(Of String) = SplitLine(sLines(iRow), cDelim)
            Dim dRow As New Dictionary(Of String, String)
            For i As Integer = 0 To Math.Min(lHeads.Count, lVals.Count) - 1
                If lHeads(i) <> "" Then dRow(lHeads(i)) = lVals(i)
            Next
            Dim sGeom As String = "POINT(0 0)"
            If dRow.ContainsKey("_GEOM") Then
                sGeom = dRow("_GEOM")
            ElseIf iX >= 0 And iY >= 0 Then
                Dim dZ As Double = If(iZ >= 0, pelritoUtils.ToDouble(lVals(iZ)), 0)
                sGeom = MkWKT("POINT", {New CoordinateZ(pelritoUtils.ToDouble(lVals(iX)), pelritoUtils.ToDouble(lVals(iY)), dZ)})
            End If
            Dim sClass As String = sFeature
            If sClass = "" And dRow.ContainsKey("_CLASS") Then sClass = dRow("_CLASS")
            If sClass = "" Then sClass = sName
            Dim sFOID As String = sName & "-" & iRow
            If sFOIDField <> "" AndAlso dRow.ContainsKey(sFOIDField) Then
                sFOID = dRow(sFOIDField)
            ElseIf dRow.ContainsKey("_FOID") Then
                sFOID = dRow("_FOID")
            End If
            lOut.Add(MkRecord(sFOID, sClass, sGeom, dRow.Where(Function(p) p.Key <> "_FOID" And p.Key <> "_CLASS" And p.Key <> "_GEOM")))
        Next
        File.WriteAllLines(sJFL, lOut)
        Return lOut.Count > 1
    End Function

#End Region

#Region "DXF (ASCII, R12 entities)"

    ''' <summary>
    ''' Writes an R12 ASCII DXF: each record on the layer of its class; points as POINT, two-point lines as
    ''' LINE, longer lines and polygons as 3D POLYLINE (closed for polygons), records of class TEXT as TEXT
    ''' with their Text field.
    ''' </summary>
    Public Function ConvertJFLtoDXF(sJFL As String, sDXF As String, ByRef sError As String) As Boolean
        Try
            Dim sb As New StringBuilder
            Dim Pair = Sub(iCode As Integer, sVal As String) sb.Append(iCode).Append(vbCrLf).Append(sVal).Append(vbCrLf)
            Dim XYZ = Sub(iBase As Integer, c As Coordinate)
                          Pair(iBase, Num(c.X)) : Pair(iBase + 10, Num(c.Y)) : Pair(iBase + 20, Num(If(Double.IsNaN(c.Z), 0, c.Z)))
                      End Sub
            Pair(0, "SECTION") : Pair(2, "HEADER") : Pair(9, "$ACADVER") : Pair(1, "AC1009") : Pair(0, "ENDSEC")
            Pair(0, "SECTION") : Pair(2, "ENTITIES")
            For Each sRec In ReadRecords(sJFL)
                Dim sLayer As String = pelritoUtils.ExtractJSONfield("_CLASS", sRec)
                Dim sWKT As String = pelritoUtils.ExtractJSONfield("_GEOM", sRec)
                If sWKT = "" Then Continue For
                For Each g In Parts(ReadGeom(sWKT))
                    Dim pts() As Coordinate = Vertices(g)
                    If sLayer = "TEXT" Then
                        Pair(0, "TEXT") : Pair(8, sLayer) : XYZ(10, pts(0)) : Pair(40, "1") : Pair(1, pelritoUtils.ExtractJSONfield("Text", sRec))
                    ElseIf TypeOf g Is Point Then
                        Pair(0, "POINT") : Pair(8, sLayer) : XYZ(10, pts(0))
                    ElseIf TypeOf g Is LineString And pts.Length = 2 Then
                        Pair(0, "LINE") : Pair(8, sLayer) : XYZ(10, pts(0)) : XYZ(11, pts(1))
                    Else
                        Dim bClosed As Boolean = TypeOf g Is Polygon
                        Pair(0, "POLYLINE") : Pair(8, sLayer) : Pair(66, "1") : XYZ(10, New Coordinate(0, 0)) : Pair(70, If(bClosed, "9", "8"))
                        For Each c In If(bClosed, pts.Take(pts.Length - 1), pts)
                            Pair(0, "VERTEX") : Pair(8, sLayer) : XYZ(10, c) : Pair(70, "32")
                        Next
                        Pair(0, "SEQEND") : Pair(8, sLayer)
                    End If
                Next
            Next
            Pair(0, "ENDSEC") : Pair(0, "EOF")
            File.WriteAllText(sDXF, sb.ToString)
            Return True
        Catch ex As Exception
            sError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the ENTITIES of an ASCII DXF: POINT, LINE, POLYLINE (with its VERTEXes), LWPOLYLINE and TEXT.
    ''' Closed polylines become polygons. The class is the layer (CADLayer with SINGLECADLAYER), with
    ''' _Point/_Line/_Area appended under APPENDDXFGEOMTYPE; each record keeps its Layer. TEXT becomes a
    ''' point of class TEXT with a Text field unless IGNOREDXFTEXT.
    ''' </summary>
    Public Function ConvertDXFtoJFL(sDXF As String, sJFL As String, sUser As String) As Boolean
        Dim sLines() As String = File.ReadAllLines(sDXF)
        Dim lCodes As New List(Of Integer)
        Dim lVals As New List(Of String)
        For i As Integer = 0 To sLines.Length - 2 Step 2
            lCodes.Add(CInt(sLines(i).Trim)) : lVals.Add(sLines(i + 1).Trim)
        Next
        Dim iStart As Integer = lVals.IndexOf("ENTITIES")
        If iStart < 0 Then Return False
        Dim sName As String = Path.GetFileNameWithoutExtension(sDXF)
        Dim lOut As New List(Of String) From {MkHeader(sJFL, sUser, _sCompany)}
        Dim Dbl = Function(s As String) Double.Parse(s, CultureInfo.InvariantCulture)
        Dim i0 As Integer = iStart + 1
        While i0 < lCodes.Count AndAlso Not (lCodes(i0) = 0 And lVals(i0) = "ENDSEC")
            ' one entity: its group pairs up to the next code 0
            Dim i1 As Integer = i0 + 1
            While i1 < lCodes.Count AndAlso lCodes(i1) <> 0 : i1 += 1 : End While
            Dim sType As String = lVals(i0)
            Dim dGroup As New Dictionary(Of Integer, String)
            Dim lPts As New List(Of Coordinate)
            For k As Integer = i0 + 1 To i1 - 1
                dGroup(lCodes(k)) = lVals(k)
                If sType = "LWPOLYLINE" And lCodes(k) = 20 Then lPts.Add(New CoordinateZ(Dbl(dGroup(10)), Dbl(lVals(k)), 0))
            Next
            Dim G = Function(iCode As Integer) If(dGroup.ContainsKey(iCode), Dbl(dGroup(iCode)), 0)
            Dim iNext As Integer = i1
            Dim bClosed As Boolean = (CInt(G(70)) And 1) = 1
            Select Case sType
                Case "POINT", "TEXT"
                    lPts.Add(New CoordinateZ(G(10), G(20), G(30)))
                Case "LINE"
                    lPts.Add(New CoordinateZ(G(10), G(20), G(30))) : lPts.Add(New CoordinateZ(G(11), G(21), G(31)))
                Case "LWPOLYLINE"
                    lPts = lPts.Select(Function(c) CType(New CoordinateZ(c.X, c.Y, G(38)), Coordinate)).ToList
                Case "POLYLINE"
                    While iNext < lCodes.Count AndAlso lVals(iNext) = "VERTEX"
                        Dim j As Integer = iNext + 1
                        Dim dV As New Dictionary(Of Integer, Double)
                        While lCodes(j) <> 0
                            If lCodes(j) = 10 Or lCodes(j) = 20 Or lCodes(j) = 30 Then dV(lCodes(j)) = Dbl(lVals(j))
                            j += 1
                        End While
                        lPts.Add(New CoordinateZ(dV(10), dV(20), If(dV.ContainsKey(30), dV(30), 0)))
                        iNext = j
                    End While
                    If iNext < lCodes.Count AndAlso lVals(iNext) = "SEQEND" Then
                        iNext += 1
                        While iNext < lCodes.Count AndAlso lCodes(iNext) <> 0 : iNext += 1 : End While
                    End If
            End Select
            i0 = iNext
            If lPts.Count = 0 Or (sType = "TEXT" And _bIgnoreDXFText) Then Continue While
            Dim sLayer As String = If(dGroup.ContainsKey(8), dGroup(8), "0")
            Dim sKind As String = If(lPts.Count = 1, "POINT", If(bClosed And lPts.Count > 2, "POLYGON", "LINESTRING"))
            Dim sClass As String = If(_bSingleCADLayer, "CADLayer", sLayer)
            If _bAppendDXFGeomType Then sClass &= "_" & If(sKind = "POINT", "Point", If(sKind = "POLYGON", "Area", "Line"))
            If sType = "TEXT" Then sClass = "TEXT"
            Dim dFields As New Dictionary(Of String, String) From {{"Layer", sLayer}}
            If sType = "TEXT" Then dFields("Text") = If(dGroup.ContainsKey(1), dGroup(1), "")
            lOut.Add(MkRecord(sName & "-" & lOut.Count, sClass, MkWKT(sKind, lPts), dFields))
        End While
        File.WriteAllLines(sJFL, lOut)
        Return True
    End Function

#End Region

#Region "KML / KMZ, GeoJSON"

    ''' <summary>
    ''' KML 2.2: a Placemark per record, named by _FOID, its fields as ExtendedData and its geometry in
    ''' WGS84 (GPSCOORDSYS). A file name ending .KMZ gets the KML zipped as doc.kml.
    ''' </summary>
    Public Function ConvertJFLtoKML(sJFL As String, sKML As String, ByRef sError As String) As Boolean
        Try
            Dim oCS As UKCoordSys = NewCoordSys(pelritoUtils.GetConfigSetting("GPSCOORDSYS"))
            Dim Coords = Function(pts As IEnumerable(Of Coordinate)) String.Join(" ", pts.Select(Function(c) String.Join(",", ToLngLat(oCS, c).Select(AddressOf Num))))
            Dim lMarks As New List(Of XElement)
            For Each sRec In ReadRecords(sJFL)
                Dim sWKT As String = pelritoUtils.ExtractJSONfield("_GEOM", sRec)
                Dim lGeoms As New List(Of XElement)
                If sWKT <> "" Then
                    For Each g In Parts(ReadGeom(sWKT))
                        If TypeOf g Is Point Then
                            lGeoms.Add(<Point><coordinates><%= Coords(g.Coordinates) %></coordinates></Point>)
                        ElseIf TypeOf g Is LineString Then
                            lGeoms.Add(<LineString><coordinates><%= Coords(g.Coordinates) %></coordinates></LineString>)
                        Else
                            Dim p As Polygon = CType(g, Polygon)
                            lGeoms.Add(<Polygon>
                                           <outerBoundaryIs><LinearRing><coordinates><%= Coords(p.Shell.Coordinates) %></coordinates></LinearRing></outerBoundaryIs>
                                           <%= p.Holes.Select(Function(h) <innerBoundaryIs><LinearRing><coordinates><%= Coords(h.Coordinates) %></coordinates></LinearRing></innerBoundaryIs>) %>
                                       </Polygon>)
                        End If
                    Next
                End If
                lMarks.Add(<Placemark>
                               <name><%= pelritoUtils.ExtractJSONfield("_FOID", sRec) %></name>
                               <ExtendedData>
                                   <%= pelritoUtils.ExtractJSONFieldNames(sRec).Where(Function(f) f <> "_GEOM").Select(Function(f) <Data name=<%= f %>><value><%= pelritoUtils.ExtractJSONfield(f, sRec) %></value></Data>) %>
                               </ExtendedData>
                               <%= If(lGeoms.Count > 1, {<MultiGeometry><%= lGeoms %></MultiGeometry>}, lGeoms.ToArray) %>
                           </Placemark>)
            Next
            Dim oDoc As New XDocument(New XDeclaration("1.0", "utf-8", Nothing),
                                      <kml><Document><name><%= Path.GetFileNameWithoutExtension(sJFL) %></name><%= lMarks %></Document></kml>)
            Dim ms As New MemoryStream
            oDoc.Save(ms)
            If Path.GetExtension(sKML).ToUpper = ".KMZ" Then
                Using oZip As New Ionic.Zip.ZipFile
                    oZip.AddEntry("doc.kml", ms.ToArray)
                    oZip.Save(sKML)
                End Using
            Else
                File.WriteAllBytes(sKML, ms.ToArray)
            End If
            Return True
        Catch ex As Exception
            sError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' GeoJSON (RFC 7946): a FeatureCollection of the records, id = _FOID, properties = the other fields,
    ''' positions [longitude, latitude] in WGS84 (GPSCOORDSYS); outer rings counterclockwise.
    ''' </summary>
    Public Sub ConvertJFLtogeoJSON(sJFL As String, sGeoJSON As String)
        Dim oCS As UKCoordSys = NewCoordSys(pelritoUtils.GetConfigSetting("GPSCOORDSYS"))
        Dim Str = Function(s As String) """" & s.Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t") & """"
        Dim Pos = Function(c As Coordinate) "[" & String.Join(",", ToLngLat(oCS, c).Select(AddressOf Num)) & "]"
        Dim Ring = Function(r As LineString, bOuter As Boolean)
                       Dim pts As Coordinate() = r.Coordinates
                       If NetTopologySuite.Algorithm.Orientation.IsCCW(pts) <> bOuter Then pts = pts.Reverse.ToArray
                       Return "[" & String.Join(",", pts.Select(Pos)) & "]"
                   End Function
        Dim Coords = Function(g As Geometry) As String
                         If TypeOf g Is Point Then Return Pos(g.Coordinate)
                         If TypeOf g Is LineString Then Return "[" & String.Join(",", g.Coordinates.Select(Pos)) & "]"
                         Dim p As Polygon = CType(g, Polygon)
                         Return "[" & String.Join(",", {Ring(p.Shell, True)}.Concat(p.Holes.Select(Function(h) Ring(h, False)))) & "]"
                     End Function
        Dim lFeats As New List(Of String)
        For Each sRec In ReadRecords(sJFL)
            Dim sWKT As String = pelritoUtils.ExtractJSONfield("_GEOM", sRec)
            Dim sGeom As String = "null"
            If sWKT <> "" Then
                Dim g As Geometry = ReadGeom(sWKT)
                If TypeOf g Is GeometryCollection Then
                    sGeom = "{""type"":""" & g.GeometryType & """,""coordinates"":[" & String.Join(",", Parts(g).Select(Coords)) & "]}"
                Else
                    sGeom = "{""type"":""" & g.GeometryType & """,""coordinates"":" & Coords(g) & "}"
                End If
            End If
            Dim sProps As String = String.Join(",", pelritoUtils.ExtractJSONFieldNames(sRec).Where(Function(f) f <> "_GEOM" And f <> "_FOID").
                                               Select(Function(f) Str(f) & ":" & Str(pelritoUtils.ExtractJSONfield(f, sRec))))
            lFeats.Add("{""type"":""Feature"",""id"":" & Str(pelritoUtils.ExtractJSONfield("_FOID", sRec)) & ",""geometry"":" & sGeom & ",""properties"":{" & sProps & "}}")
        Next
        File.WriteAllText(sGeoJSON, "{""type"":""FeatureCollection"",""features"":[" & vbLf & String.Join("," & vbLf, lFeats) & vbLf & "]}")
    End Sub

#End Region

#Region "MapInfo MID/MIF"

    ''' <summary>The MIF CoordSys clause for the GPSPROJECTION setting: ITM, else British National Grid.</summary>
    Private Shared Function MIFCoordSys() As String
        If pelritoUtils.GetConfigSetting("GPSPROJECTION").ToUpper = "ITM" Then Return "CoordSys Earth Projection 8, 115, ""m"", -8, 53.5, 0.99982, 600000, 750000"
        Return "CoordSys Earth Projection 8, 79, ""m"", -2, 49, 0.9996012717, 400000, -100000"
    End Function

    ''' <summary>
    ''' MapInfo interchange: sFolder\[job].MIF (header, columns of every field, Point/Pline/Region objects)
    ''' and .MID (one comma-separated quoted row per object).
    ''' </summary>
    Public Function ConvertJFLtoMIDMIF(sJFL As String, sFolder As String, ByRef sError As String) As Boolean
        Try
            Dim lRecs As List(Of String) = ReadRecords(sJFL)
            Dim lCols As List(Of String) = AllFieldNames(lRecs, "_FOID", "_CLASS").Where(Function(s) s <> "_GEOM").ToList
            Dim sBase As String = sFolder & "\" & Path.GetFileNameWithoutExtension(sJFL)
            Dim sbMIF As New StringBuilder
            sbMIF.AppendLine("Version 300").AppendLine("Charset ""WindowsLatin1""").AppendLine("Delimiter "",""").AppendLine(MIFCoordSys())
            sbMIF.AppendLine("Columns " & lCols.Count)
            lCols.ForEach(Sub(c) sbMIF.AppendLine("  " & c.Replace(" ", "_") & " Char(254)"))
            sbMIF.AppendLine("Data")
            Dim sbMID As New StringBuilder
            Dim XY = Function(c As Coordinate) Num(c.X) & " " & Num(c.Y)
            For Each sRec In lRecs
                Dim sWKT As String = pelritoUtils.ExtractJSONfield("_GEOM", sRec)
                sbMIF.AppendLine()
                If sWKT = "" Then
                    sbMIF.AppendLine("None")
                Else
                    Dim g As Geometry = ReadGeom(sWKT)
                    If TypeOf g Is Point Then
                        sbMIF.AppendLine("Point " & XY(g.Coordinate))
                    ElseIf TypeOf g Is ILineal Then
                        sbMIF.AppendLine("Pline Multiple " & g.NumGeometries)
                        For Each p In Parts(g)
                            sbMIF.AppendLine("  " & p.NumPoints)
                            For Each c In p.Coordinates : sbMIF.AppendLine(XY(c)) : Next
                        Next
                    Else
                        Dim lRings As List(Of LinearRing) = Parts(g).SelectMany(Function(p) {CType(p, Polygon).Shell}.Concat(CType(p, Polygon).Holes)).ToList
                        sbMIF.AppendLine("Region " & lRings.Count)
                        For Each r In lRings
                            sbMIF.AppendLine("  " & r.NumPoints)
                            For Each c In r.Coordinates : sbMIF.AppendLine(XY(c)) : Next
                        Next
                    End If
                End If
                sbMID.AppendLine(String.Join(",", lCols.Select(Function(c) Quote(pelritoUtils.ExtractJSONfield(c, sRec)))))
            Next
            File.WriteAllText(sBase & ".MIF", sbMIF.ToString)
            File.WriteAllText(sBase & ".MID", sbMID.ToString)
            Return True
        Catch ex As Exception
            sError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads a MID and the MIF beside it: each Point, Line, Pline (first section) and Region (first
    ''' polygon) with its MID row becomes a record; other objects are skipped. Columns _FOID and _CLASS are
    ''' used when present; otherwise the class is the file name.
    ''' </summary>
    Public Function ConvertMIDMIFtoJFL(sMID As String, sJFL As String, sUser As String) As Boolean
        Dim sExt As String = Path.GetExtension(sMID)
        Dim sMIF() As String = File.ReadAllLines(Path.ChangeExtension(sMID, If(sExt = sExt.ToUpper, ".MIF", ".mif")))
        Dim sMIDLines() As String = File.ReadAllLines(sMID)
        Dim sName As String = Path.GetFileNameWithoutExtension(sMID)
        Dim cDelim As Char = vbTab(0)
        Dim lCols As New List(Of String)
        Dim i As Integer = 0
        While Not sMIF(i).Trim.ToUpper.StartsWith("DATA")
            Dim sWords() As String = sMIF(i).Trim.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If sWords.Length > 1 AndAlso sWords(0).ToUpper = "DELIMITER" Then cDelim = sWords(1).Trim(""""c)(0)
            If sWords.Length > 1 AndAlso sWords(0).ToUpper = "COLUMNS" Then
                For k As Integer = 1 To CInt(sWords(1))
                    lCols.Add(sMIF(i + k).Trim.Split(" "c)(0))
                Next
                i += CInt(sWords(1))
            End If
            i += 1
        End While
        Dim Words = Function(s As String) s.Trim.Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
        Dim Pt = Function(s As String) New CoordinateZ(Double.Parse(Words(s)(0), CultureInfo.InvariantCulture), Double.Parse(Words(s)(1), CultureInfo.InvariantCulture), 0)
        Dim lOut As New List(Of String) From {MkHeader(sJFL, sUser, _sCompany)}
        Dim iObj As Integer = -1
        i += 1
        While i < sMIF.Length
            Dim sW() As String = Words(sMIF(i))
            i += 1
            If sW.Length = 0 Then Continue While
            Dim sKey As String = sW(0).ToUpper
            If Not {"POINT", "LINE", "PLINE", "REGION", "NONE", "TEXT", "ARC", "RECT", "ROUNDRECT", "ELLIPSE", "MULTIPOINT", "COLLECTION"}.Contains(sKey) Then Continue While
            iObj += 1
            Dim lPts As New List(Of Coordinate)
            Dim sKind As String = ""
            Select Case sKey
                Case "POINT"
                    sKind = "POINT" : lPts.Add(Pt(sW(1) & " " & sW(2)))
                Case "LINE"
                    sKind = "LINESTRING" : lPts.Add(Pt(sW(1) & " " & sW(2))) : lPts.Add(Pt(sW(3) & " " & sW(4)))
                Case "PLINE", "REGION"
                    ' the number of vertices of the first section: on the same line for a simple Pline,
                    ' otherwise on the next line
                    Dim iCount As Integer
                    If sKey = "PLINE" And sW.Length = 2 Then
                        iCount = CInt(sW(1))
                    Else
                        iCount = CInt(Words(sMIF(i))(0)) : i += 1
                    End If
                    For k As Integer = 0 To iCount - 1
                        lPts.Add(Pt(sMIF(i + k)))
                    Next
                    i += iCount
                    sKind = If(sKey = "PLINE", "LINESTRING", "POLYGON")
            End Select
            If sKind = "" Then Continue While
            Dim lVals As List(Of String) = SplitLine(sMIDLines(iObj), cDelim)
            Dim dRow As New Dictionary(Of String, String)
            For k As Integer = 0 To Math.Min(lCols.Count, lVals.Count) - 1
                dRow(lCols(k)) = lVals(k)
            Next
            Dim sFOID As String = If(dRow.ContainsKey("_FOID"), dRow("_FOID"), sName & "-" & (iObj + 1))
            Dim sClass As String = If(dRow.ContainsKey("_CLASS"), dRow("_CLASS"), sName)
            lOut.Add(MkRecord(sFOID, sClass, MkWKT(sKind, lPts), dRow.Where(Function(p) p.Key <> "_FOID" And p.Key <> "_CLASS")))
        End While
        File.WriteAllLines(sJFL, lOut)
        Return lOut.Count > 1
    End Function

#End Region

#Region "HTML table, form definition, HMD bundle"

    ''' <summary>An HTML page with one table: a column per field, a row per record.</summary>
    Public Sub ConvertJFLtoHTMLTable(sJFL As String, sHTML As String)
        Dim lRecs As List(Of String) = ReadRecords(sJFL)
        Dim lCols As List(Of String) = AllFieldNames(lRecs, "_FOID", "_CLASS")
        Dim H = Function(s As String) Net.WebUtility.HtmlEncode(s)
        Dim sb As New StringBuilder
        sb.AppendLine("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>" & H(Path.GetFileNameWithoutExtension(sJFL)) & "</title></head><body>")
        sb.AppendLine("<table border=""1""><tr>" & String.Concat(lCols.Select(Function(c) "<th>" & H(c) & "</th>")) & "</tr>")
        For Each sRec In lRecs
            sb.AppendLine("<tr>" & String.Concat(lCols.Select(Function(c) "<td>" & H(pelritoUtils.ExtractJSONfield(c, sRec)) & "</td>")) & "</tr>")
        Next
        sb.AppendLine("</table></body></html>")
        File.WriteAllText(sHTML, sb.ToString)
    End Sub

    ''' <summary>
    ''' Writes a form definition (JSN, as clsJFLtoIceXLSX.ExportAssetForm writes it) for the data: a
    ''' FeatureType/FeatureStyling line, then "[", a {FieldName,FieldType} line per field not starting with
    ''' "_" (Numeric when every value is a number, else Text), then "]". bMultiple writes one form per class,
    ''' [class].JSN beside sJSN; otherwise every record goes into sJSN. An existing form is kept unless
    ''' bOverwrite.
    ''' </summary>
    Public Function ConvertJFLtoFormDefinition(sJFL As String, sJSN As String, bMultiple As Boolean, bOverwrite As Boolean) As Boolean
        Dim lRecs As List(Of String) = ReadRecords(sJFL)
        If lRecs.Count = 0 Then Return False
        Directory.CreateDirectory(Path.GetDirectoryName(sJSN))
        Dim lGroups = If(bMultiple, lRecs.GroupBy(Function(s) pelritoUtils.ExtractJSONfield("_CLASS", s)).ToList, lRecs.GroupBy(Function(s) "").ToList)
        For Each oGroup In lGroups
            Dim sTarget As String = If(bMultiple, Path.GetDirectoryName(sJSN) & "\" & oGroup.Key & ".JSN", sJSN)
            If File.Exists(sTarget) And Not bOverwrite Then Continue For
            Dim sFirst As String = oGroup.First
            Dim sWKT As String = pelritoUtils.ExtractJSONfield("_GEOM", sFirst)
            Dim sType As String = If(sWKT = "", "Point", KindName(ReadGeom(sWKT)).Replace("Line", "Linear"))
            Dim sStyle As String = pelritoUtils.ExtractJSONfield("_STYLE", sFirst)
            Dim lLines As New List(Of String) From {
                "{" & pelritoUtils.mkJSONpair("FeatureType", sType) & "," & pelritoUtils.mkJSONpair("FeatureStyling", If(sStyle = "", "Black,0", sStyle)) & "},", "["}
            For Each sField In AllFieldNames(oGroup).Where(Function(s) Not s.StartsWith("_"))
                Dim lVals = oGroup.Select(Function(s) pelritoUtils.ExtractJSONfield(sField, s)).Where(Function(v) v <> "").ToList
                Dim bNumeric As Boolean = lVals.Count > 0 AndAlso lVals.All(Function(v) Double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, Nothing))
                lLines.Add("{" & pelritoUtils.mkJSONpair("FieldName", sField) & "," & pelritoUtils.mkJSONpair("FieldType", If(bNumeric, "Numeric", "Text")) & "},")
            Next
            lLines.Add("]")
            File.WriteAllLines(sTarget, lLines)
        Next
        Return True
    End Function

    ''' <summary>
    ''' The HMD bundle: the job split into one JFL per class in sFolder ([class].JFL, each with the job
    ''' header), all zipped into sFolder\[job].HMD.
    ''' </summary>
    Public Sub JFLtoHMDBundle(sJFL As String, sFolder As String)
        Directory.CreateDirectory(sFolder)
        Dim lHeader As New List(Of String)
        Dim sHeader As String = pelritoUtils.GetJobHeaderLine(sJFL)
        If sHeader <> "" Then lHeader.Add(sHeader)
        Dim sHMD As String = sFolder & "\" & Path.GetFileNameWithoutExtension(sJFL) & ".HMD"
        pelritoUtils.DeleteFile(sHMD)
        Using oZip As New Ionic.Zip.ZipFile
            For Each oGroup In ReadRecords(sJFL).GroupBy(Function(s) pelritoUtils.ExtractJSONfield("_CLASS", s))
                Dim sClassJFL As String = sFolder & "\" & oGroup.Key & ".JFL"
                File.WriteAllLines(sClassJFL, lHeader.Concat(oGroup))
                oZip.AddFile(sClassJFL, "")
            Next
            oZip.Save(sHMD)
        End Using
    End Sub

#End Region

#Region "Job status and repair design sheets"

    ''' <summary>A JobStatus record for a task; every field also goes into JobSettings as "name=value+".</summary>
    Private Shared Function MkJobStatus(sTaskName As String, lFields As List(Of KeyValuePair(Of String, String))) As String
        Dim dFirst As New Dictionary(Of String, String) From {{"JobStatus", "Assigned"}, {"TaskName", sTaskName}}
        Dim sSettings As String = String.Concat(lFields.Select(Function(kv) kv.Key & "=" & kv.Value & "+"))
        Return MkRecord("TRS-" & sTaskName, "JobStatus", "POINT(0 0)", dFirst.Concat(lFields).Concat({New KeyValuePair(Of String, String)("JobSettings", sSettings)}))
    End Function

    ''' <summary>Adds records to a job file; a new file gets a header first (several sheets of one workbook
    ''' go into one file).</summary>
    Private Shared Sub AppendRecords(sJFL As String, sCompany As String, lRecs As List(Of String))
        If Not File.Exists(sJFL) Then lRecs.Insert(0, MkHeader(sJFL, "", sCompany))
        File.AppendAllLines(sJFL, lRecs)
    End Sub

    Private Shared Function FieldPair(sHead As String, sVal As String) As KeyValuePair(Of String, String)
        Return New KeyValuePair(Of String, String)(sHead.Trim.Replace(" ", "_"), sVal.Trim)
    End Function

    ''' <summary>
    ''' A request sheet (tab-separated, header row) gives one JobStatus record per row with a first column:
    ''' TaskName = first column + "-" + workbook name, and each column as a field (e.g. fieldUser,
    ''' StartDate, JobDesc).
    ''' </summary>
    Public Sub ConvertTXTtoJobStatusJFL(sTXT As String, sJFL As String, sCompany As String, sXLSname As String)
        Dim sLines() As String = File.ReadAllLines(sTXT)
        Dim sHeads() As String = sLines(0).Split(vbTab(0))
        Dim lRecs As New List(Of String)
        For Each sLine In sLines.Skip(1)
            Dim sVals() As String = sLine.Split(vbTab(0))
            If sVals(0).Trim = "" Then Continue For
            Dim lFields = Enumerable.Range(0, Math.Min(sHeads.Length, sVals.Length)).Where(Function(k) sHeads(k).Trim <> "").Select(Function(k) FieldPair(sHeads(k), sVals(k))).ToList
            lRecs.Add(MkJobStatus(sVals(0).Trim & "-" & sXLSname, lFields))
        Next
        AppendRecords(sJFL, sCompany, lRecs)
    End Sub

    ''' <summary>
    ''' A CHM instruction sheet describes one job as label/value rows (column 1 label, column 2 value): one
    ''' JobStatus record named after the workbook, with each label as a field.
    ''' </summary>
    Public Sub ConvertTXTtoCHMJobStatusJFL(sTXT As String, sJFL As String, sCompany As String, sXLSname As String)
        Dim lFields = File.ReadAllLines(sTXT).Select(Function(s) s.Split(vbTab(0))).Where(Function(a) a.Length > 1 AndAlso a(0).Trim <> "").
            Select(Function(a) FieldPair(a(0), a(1))).ToList
        AppendRecords(sJFL, sCompany, New List(Of String) From {MkJobStatus(sXLSname, lFields)})
    End Sub

    ''' <summary>
    ''' Repair design rows from the workbook's sheets (the tab-separated CSVs\*.TXT that XLS2CSV writes
    ''' beside it) are placed by cross-referencing their text with the network list: the first cell that
    ''' equals a field value of a network record gives that record's geometry. Rows with no match are left
    ''' out. Returns True when any row was placed.
    ''' </summary>
    Public Function Convert1DRepairDesignToJFL(sCompany As String, sXLS As String, sJFL As String, sNetwork As String) As Boolean
        Dim dNetwork As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each sRec In ReadRecords(sNetwork)
            Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sRec)
            For Each sField In pelritoUtils.ExtractJSONFieldNames(sRec).Where(Function(s) Not s.StartsWith("_"))
                Dim sVal As String = pelritoUtils.ExtractJSONfield(sField, sRec).Trim
                If sVal <> "" And Not dNetwork.ContainsKey(sVal) Then dNetwork(sVal) = sGeom
            Next
        Next
        Dim sName As String = Path.GetFileNameWithoutExtension(sXLS)
        Dim lOut As New List(Of String) From {MkHeader(sJFL, "", sCompany)}
        For Each sTXT In Directory.GetFiles(Path.GetDirectoryName(sXLS) & "\CSVs", "*.TXT")
            Dim sLines() As String = File.ReadAllLines(sTXT)
            Dim sHeads() As String = sLines(0).Split(vbTab(0))
            For Each sLine In sLines.Skip(1)
                Dim sVals() As String = sLine.Split(vbTab(0))
                Dim sMatch As String = sVals.Select(Function(s) s.Trim).FirstOrDefault(Function(s) dNetwork.ContainsKey(s))
                If sMatch Is Nothing Then Continue For
                lOut.Add(MkRecord(sCompany & "-" & sName & "-" & lOut.Count, "RepairDesign", dNetwork(sMatch),
                    Enumerable.Range(0, Math.Min(sHeads.Length, sVals.Length)).Where(Function(k) sHeads(k).Trim <> "").Select(Function(k) FieldPair(sHeads(k), sVals(k)))))
            Next
        Next
        File.WriteAllLines(sJFL, lOut)
        Return lOut.Count > 1
    End Function

#End Region

End Class
