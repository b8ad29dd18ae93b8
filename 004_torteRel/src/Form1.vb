Imports System.Data.SQLite
Imports fenveNia

Public Class Form1
    ''' <summary>
    ''' Shared by every commit: CommitMixedJFL calls ReadJPGOptions with each source's folder before
    ''' committing it, and CommitSingleOLEDBRow then uses ExpandPathToJPG, so JPG values are
    ''' expanded with the options of the source currently being committed.
    ''' </summary>
    Dim _myExportHelper As New ExportHelper
    ''' <summary>
    ''' Set only by CommitSingleOLEDBRow when a field, geometry or inspection update fails, and
    ''' never cleared, so AnyErrors reports any such failure since the form was created. A failed
    ''' connect or row creation returns False without setting it.
    ''' </summary>
    Dim _bSomeErrors As Boolean = False
    ''' <summary>
    ''' One record of K-Sources.TXT. sClass is compared with the _CLASS of JFL lines, sSourceFile is
    ''' handed to pelritoDBaccess, the shape of sSourceGeometry picks the geometry write path, and
    ''' sLatestInspectionDetails holds "table,parentField,targetField". The constructor sets the
    ''' flags and sSourceINSERT; the other strings stay Nothing until
    ''' CompileListofCommitableFeatures or SaveConnectionDetails fills them.
    ''' </summary>
    Private Class pelritoExternalDataSourceDefinition
        Public sClass As String
        Public sSourceType As String
        Public sSourceFile As String
        Public sSourceTable As String
        Public sSourceFOID As String
        Public sSourceGeometry As String
        Public sHistoryFields As String
        Public sLatestInspectionDetails As String
        Public bSSL As Boolean
        Public bAutoPublish As Boolean
        Public bIsAutoQuery As Boolean
        Public sSourceINSERT As String
        Public bIs3d As Boolean
        Public Sub New(sClass As String)
            Me.sClass = sClass
            bSSL = False
            bAutoPublish = False
            bIsAutoQuery = False
            sSourceINSERT = ""
            bIs3d = False
        End Sub
    End Class
    ''' <summary>
    ''' One named stored query from the queries file. sParams holds "name:list" strings built from
    ''' consecutive PARAMnNAME/PARAMnLIST entries.
    ''' </summary>
    Private Class pelritoExternalDataSourceQueries
        Public sName As String
        Public sQuery As String
        Public sDataSource As String
        Public sParams As List(Of String)
        Public Sub New(sName As String)
            Me.sName = sName
            sQuery = ""
            sDataSource = ""
            sParams = New List(Of String)
        End Sub
    End Class

    ''' <summary>
    ''' The log name comes from ddMMMyy, so each day writes to a new file in the temp folder. With
    ''' bUnderline, a dash line as long as the whole entry follows it; a 20-character message gives
    ''' 29 dashes (8 for HH:mm:ss, 1 space, 20 for the text).
    ''' </summary>
    Private Sub AddLogEntry(sMsg As String, Optional bUnderline As Boolean = False)
        Dim sPath As String = GetTempFolder() & "\" & Date.Now.ToString("ddMMMyy") & ".log"
        Dim sEntry As String = Date.Now.ToString("HH:mm:ss") & " " & sMsg
        AppendToFile(sPath, sEntry)

        If bUnderline Then
            AppendToFile(sPath, New String("-", sEntry.Length))
        End If

    End Sub

    ''' <summary>
    ''' Each line of the class's form file is read as a JSON record. The result is True only when a
    ''' line whose FieldName equals sField also has ReadOnly exactly "True". A missing form file
    ''' gives False, so every field is then written.
    ''' </summary>
    Private Function isFieldReadonly(sCLASS As String, sField As String)
        Dim sFormPath As String = GetFormFilePath(sCLASS)
        If Not System.IO.File.Exists(sFormPath) Then Return False
        Dim ssLines As List(Of String) = ReadAllLines(sFormPath)
        For Each jLine As String In ssLines
            If ExtractJSONfield("FieldName", jLine) = sField Then
                If ExtractJSONfield("ReadOnly", jLine) = "True" Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The extended setting "&lt;field&gt;-AUXFIELD" has the form "table,keyField", and the key
    ''' value is read from the JSON line's own keyField. For example, "tblAux,SiteFOID" with
    ''' SiteFOID "S1" writes the value into tblAux on the row whose SiteFOID is "S1". True means the
    ''' value went to the aux table and the caller must not also write it to the main table.
    ''' </summary>
    Private Function UpdateAuxField(myDB As pelritoDBaccess, sClass As String, sField As String, sValue As String, sJSONLine As String) As Boolean
        Dim sAux As String = pelritoUtils.GetDataSourceExtentedSetting(sClass, sField & "-AUXFIELD")
        If sAux = "" Then Return False
        Dim sAuxTable As String = pelritoUtils.getCSVField(0, sAux, ",")
        Dim sAuxFOIDField As String = pelritoUtils.getCSVField(1, sAux, ",")
        Dim sAuxTargetFOID As String = pelritoUtils.ExtractJSONfield(sAuxFOIDField, sJSONLine)
        If sAuxTargetFOID = "" Then Return False
        ' On any failure, False makes the caller write the value to the main source table instead.
        If Not myDB.UpdateSingleField(sAuxTable, sAuxFOIDField, sAuxTargetFOID, sField, sValue, False) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Uses one connection per JSON line, in a fixed order: connect, create the row keyed on _FOID,
    ''' write geometry, write fields, write the latest-inspection back-link, disconnect. Failures
    ''' after the row is created are collected in sError rather than stopping, so one bad field does
    ''' not block the others. The row keeps whatever values succeeded even when False is returned.
    ''' </summary>
    Private Function CommitSingleOLEDBRow(myExternalDB As pelritoExternalDataSourceDefinition, sJSONLine As String) As Boolean
        Dim myDB As New pelritoDBaccess(myExternalDB.sSourceFile)
        Dim sFOID As String = ExtractJSONfield("_FOID", sJSONLine)
        Dim sGeom As String = ExtractJSONfield("_GEOM", sJSONLine)
        Dim sError As String = ""

        AddLogEntry("Start Proceesing FOID:" & sFOID)


        ' Extra logging inside pelritoDBaccess is switched on only when the FULLCOMMITLOGGING
        ' config set _bFullLogging.
        If _bFullLogging Then myDB.SetFullLogging(_bFullLogging)

        ' Keeps one connection open across the many UpdateSingleField calls below; it is released
        ' after the inspection back-link.
        If Not myDB.KeepConnect(True) Then
            AddLogEntry("Errors Proceesing FOID:" & sFOID & ":" & "Unable To Connect")
            Return False
        End If

        ' The row must exist before any field update, because every update below is keyed on the
        ' source FOID column and this FOID. sSourceINSERT supplies the insert syntax configured
        ' for the source.
        If Not myDB.CreateNewRow(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, myExternalDB.sSourceINSERT) Then
            AddLogEntry("Errors Proceesing FOID:" & sFOID & ":" & "Unable To Create Row")
            Return False
        End If

        ' An empty geometry expression means the source stores no geometry, so _GEOM is ignored.
        If Not myExternalDB.sSourceGeometry = "" Then
            ' Point geometry: the form of sSourceGeometry picks how the point is stored.
            If sGeom.StartsWith("POINT") Then
                Dim pt As dPT3d = pelritoMaths.WKTtoPT(sGeom)
                ' Exactly one comma means two plain columns such as "Easting,Northing". X goes to
                ' the first and Y to the second, each formatted with three decimals, e.g. 1234.5
                ' becomes "1234.500".
                If getCharCount(myExternalDB.sSourceGeometry, ",") = 1 Then
                    If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, getCSVField(0, myExternalDB.sSourceGeometry, ","), pt.X.ToString("0.000"), False) Then sError = sError & "Unable To update X,"
                    If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, getCSVField(1, myExternalDB.sSourceGeometry, ","), pt.Y.ToString("0.000"), False) Then sError = sError & "Unable To update Y,"
                ElseIf myExternalDB.sSourceGeometry.StartsWith("AsText") Then
                    ' The form "AsText(col)" names the target column inside the brackets. The
                    ' value written is a GeomFromText expression built from the 2D WKT and the
                    ' configured SRID.
                    Dim sTargetName As String = myExternalDB.sSourceGeometry.Replace("AsText(", "").Replace(")", "")
                    sGeom = pelritoMaths.To2D(sGeom)
                    If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, sTargetName, "GeomFromText('" & sGeom & "'," & _sSRIDZone & ")", False) Then sError = sError & "Unable To SpacialLite geom,"
                ElseIf myExternalDB.sSourceGeometry.Contains(".STAsText()") Then
                    ' The form "col.STAsText()" writes a geometry::STGeomFromText expression into
                    ' col.
                    Dim sTargetName As String = myExternalDB.sSourceGeometry.Replace(".STAsText()", "")
                    sGeom = pelritoMaths.To2D(sGeom)
                    If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, sTargetName, "geometry::STGeomFromText('" & sGeom & "'," & _sSRIDZone & ")", False) Then sError = sError & "Unable To SQL geom,"
                ElseIf myExternalDB.sSourceGeometry.StartsWith("SDO_UTIL.TO_WKTGEOMETRY") Then
                    ' The form "SDO_UTIL.TO_WKTGEOMETRY(col)" writes an Oracle SDO_GEOMETRY
                    ' constructor into col.
                    Dim sTargetName As String = myExternalDB.sSourceGeometry.Replace("SDO_UTIL.TO_WKTGEOMETRY(", "").Replace(")", "")
                    sGeom = pelritoMaths.To2D(sGeom)
                    If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, sTargetName, "SDO_GEOMETRY('" & sGeom & "'," & _sSRIDZone & ")", False) Then sError = sError & "Unable To update Oracle Geom"
                Else
                    ' Any other expression is used as a column name, and the raw WKT text is
                    ' written to it unchanged.
                    If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, myExternalDB.sSourceGeometry, sGeom, False) Then sError = sError & "Unable To update POINT GEOM,"
                End If
            Else
                ' Non-point geometry, such as lines and polygons, arrives here; the same
                ' expression forms are recognised, except that the two-column form has no write
                ' path.
                If myExternalDB.sSourceGeometry.StartsWith("AsText") Then
                    ' The polygon ring is closed by appending its first point and rebuilding the
                    ' WKT with PolyLinetoWKT.
                    If sGeom.StartsWith("POLYGON") Then
                        Dim ptsLine As New List(Of dPT3d)
                        pelritoMaths.WKTtoPTS(sGeom, ptsLine)
                        ptsLine.Add(ptsLine.First)
                        sGeom = PolyLinetoWKT(ptsLine, True)
                    End If
                    sGeom = pelritoMaths.To2D(sGeom)
                    ' Every parenthesis is doubled, so POLYGON(a) becomes POLYGON((a)) before it
                    ' is embedded in GeomFromText.
                    If sGeom.StartsWith("POLYGON") Then sGeom = sGeom.Replace("(", "((").Replace(")", "))")
                    If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, myExternalDB.sSourceGeometry.Replace("AsText(", "").Replace(")", ""), "GeomFromText('" & sGeom & "'," & _sSRIDZone & ")", False) Then sError = sError & "Unable To update X,"
                ElseIf myExternalDB.sSourceGeometry.Contains(".STAsText()") Then
                    Dim sTargetName As String = myExternalDB.sSourceGeometry.Replace(".STAsText()", "")
                    sGeom = pelritoMaths.To2D(sGeom)
                    If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, sTargetName, "geometry::STGeomFromText('" & sGeom & "'," & _sSRIDZone & ")", False) Then sError = sError & "Unable To SQL geom,"
                ElseIf myExternalDB.sSourceGeometry.StartsWith("SDO_UTIL.TO_WKTGEOMETRY") Then
                    Dim sTargetName As String = myExternalDB.sSourceGeometry.Replace("SDO_UTIL.TO_WKTGEOMETRY(", "").Replace(")", "")
                    sGeom = pelritoMaths.To2D(sGeom)
                    Dim bUpdateOracle As Boolean = False
                    AddLogEntry("Commiting Oracle Linear")
                    ' 2D WKT longer than 2000 characters is passed with the source file to
                    ' UpdateGeomFieldORACLE; shorter text is written inline as an SDO_GEOMETRY
                    ' expression.
                    If sGeom.Length > 2000 Then bUpdateOracle = True

                    If bUpdateOracle Then
                        If Not myDB.UpdateGeomFieldORACLE(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, sTargetName, sGeom, _sSRIDZone, myExternalDB.sSourceFile, False) Then sError = sError & "Unable To update Oracle Geom"
                    Else
                        If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, sTargetName, "SDO_GEOMETRY('" & sGeom & "'," & _sSRIDZone & ")", False) Then sError = sError & "Unable To update Oracle Geom"
                    End If

                Else
                    ' Only a single plain column takes raw WKT. A two-column X,Y expression has
                    ' nothing to store a line or polygon in, so nothing is written and no error is
                    ' recorded.
                    If getCharCount(myExternalDB.sSourceGeometry, ",") = 0 Then
                        If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, myExternalDB.sSourceGeometry, sGeom, False) Then sError = sError & "Unable To update POINT GEOM,"
                    End If
                End If
            End If
        End If

        ' Every field name in the JSON line is a candidate column in the source table.
        Dim ssFieldNames As List(Of String) = ExtractJSONFieldNames(sJSONLine)

        Dim varAuxFields As Boolean = False
        ' When ANYAUXFIELDS is not "1", the per-field AUXFIELD lookups are skipped entirely.
        If GetDataSourceExtentedSetting(myExternalDB.sClass, "ANYAUXFIELDS") = "1" Then varAuxFields = True

        For Each sField As String In ssFieldNames
            sField = sField.Trim
            ' Skipped names: those starting with "_" (such as _FOID, _GEOM and _CLASS), blank
            ' names, "geom" in any case, since geometry comes from _GEOM, and read-only form
            ' fields when SKIPREADONLYFIELDS is on.
            If sField.StartsWith("_") Then

            ElseIf sField = "" Then

            ElseIf sField.ToLower = "geom" Then

            ElseIf _bSkipReadOnlyFields AndAlso isFieldReadonly(myExternalDB.sClass, sField) Then

            Else
                Dim sVal As String = ExtractJSONfield(sField, sJSONLine)
                ' The ".JPG" test is case-sensitive; only such values are rewritten by the export
                ' helper set up for the current source.
                If sVal.EndsWith(".JPG") Then sVal = _myExportHelper.ExpandPathToJPG(sVal)

                ' Lookup values such as "3|Blocked" keep only the text before the first "|", here
                ' "3".
                If _bCommitLookups Then
                    If sVal.Contains("|") Then
                        sVal = getCSVField(0, sVal, "|")
                    End If
                End If

                Dim bIsAuxfield As Boolean = False
                If varAuxFields Then
                    If UpdateAuxField(myDB, myExternalDB.sClass, sField, sVal, sJSONLine) Then bIsAuxfield = True
                End If

                If Not bIsAuxfield Then
                    ' Each failed field is appended to sError with its name and value for the log
                    ' line written at the end.
                    If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, sField, sVal, False) Then sError = sError & "Unable To update field:" & sField & " with " & sVal & ","
                End If
            End If

        Next

        ' Example: "tblSite,SiteFOID,LastInsp" with SiteFOID "S1" in the JSON line writes this
        ' row's FOID into LastInsp on the tblSite row whose SiteFOID is "S1".
        If myExternalDB.sLatestInspectionDetails <> "" Then
            Dim sInspTable As String = getCSVField(0, myExternalDB.sLatestInspectionDetails, ",")
            Dim sParentField As String = getCSVField(1, myExternalDB.sLatestInspectionDetails, ",")
            Dim sTargetField As String = getCSVField(2, myExternalDB.sLatestInspectionDetails, ",")
            Dim sParentVal As String = ExtractJSONfield(sParentField, sJSONLine)
            If Not myDB.UpdateSingleField(sInspTable, sParentField, sParentVal, sTargetField, sFOID, False) Then sError = sError & "Unable To update LATESTINSPECTION field:" & sTargetField & " with " & sFOID & ","
        End If

        ' Closes the connection held open since the start of the row; the error checks follow.
        myDB.KeepConnect(False)

        ' Any collected error marks the whole run, is logged with the FOID, and fails this row.
        If Not sError = "" Then
            _bSomeErrors = True
            AddLogEntry("Errors Proceesing FOID:" & sFOID & ":" & sError)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Only the four database types are committed. "internal" and unknown types return False, and
    ''' the caller counts that as an error.
    ''' </summary>
    Private Function GenericCommitSingleRow(myExternalDB As pelritoExternalDataSourceDefinition, sJSONLine As String) As Boolean
        Dim bSuccess As Boolean = False
        If myExternalDB.sSourceType = "internal" Then

        ElseIf myExternalDB.sSourceType = "ACCESS" Or myExternalDB.sSourceType = "SQL" Or myExternalDB.sSourceType = "ORACLE" Or myExternalDB.sSourceType = "SQLITE" Then
            bSuccess = CommitSingleOLEDBRow(myExternalDB, sJSONLine)
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' These switches are set by PushWholeFolder from config before any commit. They are only ever
    ''' moved away from their defaults, so once switched they stay switched for the life of the
    ''' form.
    ''' </summary>
    Dim _bSkipReadOnlyFields As Boolean = False
    Dim _bFullLogging As Boolean = False
    Dim _bCommitLookups As Boolean = True
    ''' <summary>
    ''' Embedded as text in every geometry expression. PushWholeFolder replaces it with the part
    ''' after "-" of the SRID setting, so "XX-1234" gives "1234".
    ''' </summary>
    Dim _sSRIDZone As String = "27700"
    Dim _bCommitOnlyEdits As Boolean = True
    ''' <summary>
    ''' Query results arrive as tab-separated "field:value" pairs. Each pair with a non-empty field
    ''' becomes a JSON pair followed by a comma, so "A:1&lt;tab&gt;B:2" gives two pairs and a
    ''' trailing comma, ready to be placed inside braces after other pairs.
    ''' </summary>
    Private Function SQLResultsToJSN(sSiteInfo As String) As String
        Dim ssFullPairs() As String
        ssFullPairs = sSiteInfo.Split(vbTab)
        Dim sOut1 As String = ""
        For Each sPair In ssFullPairs
            Dim sField As String = pelritoUtils.getCSVField(0, sPair, ":")
            Dim sVal As String = pelritoUtils.getCSVField(1, sPair, ":")
            If Not sField = "" Then
                sOut1 = sOut1 & pelritoUtils.mkJSONpair(sField, sVal) & ","
            End If
        Next
        Return sOut1
    End Function

    ''' <summary>
    ''' Reads the JFL again after the commit. For lines of sClassToFix that carry a SiteFOID but no
    ''' SiteID, it looks up tblSite.SiteID and writes it to that row of sTableToFix. For Inspection
    ''' lines with a site ID whose Completed value is empty or contains "0000", it appends the line
    ''' plus a RowSite record of the whole site row to WordExport.JFL.
    ''' </summary>
    Private Function UpdateJoinedSiteIDs(myExternalDB As pelritoExternalDataSourceDefinition, sJFL As String, sClassToFix As String, sTableToFix As String) As Boolean
        Dim sSQLOUT As String = ""

        Dim nFixedCount As Integer = 0

        Dim myDB As New pelritoDBaccess(myExternalDB.sSourceFile)
        Dim sError As String = ""
        ' The WordExport file in the temp folder is only appended to here, never truncated.
        Dim sAddJFL As String = pelritoUtils.GetTempFolder & "\WordExport.JFL"
        Dim nAddedLines As Integer = 0

        Dim reader As New System.IO.StreamReader(sJFL)
        Do
            Dim sJSONline As String = reader.ReadLine
            If sJSONline Is Nothing Then Exit Do
            Dim sCLASS As String = pelritoUtils.ExtractJSONfield("_CLASS", sJSONline)
            If sCLASS = sClassToFix Then
                Dim sRowFOID As String = pelritoUtils.ExtractJSONfield("_FOID", sJSONline)
                Dim sSiteFOID As String = pelritoUtils.ExtractJSONfield("SiteFOID", sJSONline)
                Dim sSiteID As String = pelritoUtils.ExtractJSONfield("SiteID", sJSONline)

                If sSiteFOID <> "" And sSiteID = "" Then
                    ' The query result looks like "SiteID:n". The integer after ":" is used only
                    ' when above 0, so an unmatched FOID leaves both the table and the line
                    ' unchanged.
                    Dim sSite As String = myDB.Query("SELECT SiteID FROM tblSite WHERE FOID=" & pelritoUtils.sqlTextDelim(sSiteFOID))
                    Console.WriteLine(sSite)
                    Dim iNewID As Integer = pelritoUtils.getCSVFieldI(1, sSite, ":")
                    AddLogEntry("Updating NewSiteFOID IN " & sClassToFix & ":" & sRowFOID & "to ID " & iNewID)
                    If iNewID > 0 Then
                        sSiteID = iNewID.ToString
                        'Add New Site ID
                        sJSONline = pelritoUtils.ReplaceJSONfield("SiteID", iNewID.ToString, sJSONline)
                        Dim sUP As String = "UPDATE " & sTableToFix & " SET SiteID =" & sSiteID & " WHERE FOID=" & pelritoUtils.sqlTextDelim(sRowFOID)
                        AddLogEntry("Update using:" & sUP)
                        Dim iNUm As Integer = myDB.SimpleQuery(sUP)
                        AddLogEntry("Update Count:" & iNUm)
                    End If
                End If

                If sSiteID <> "" And sClassToFix = "Inspection" Then
                    Dim sCompleted As String = pelritoUtils.ExtractJSONfield("Completed", sJSONline)
                    ' An empty Completed value, or one containing "0000", is treated as not yet
                    ' completed.
                    If sCompleted = "" Or sCompleted.Contains("0000") Then
                        pelritoUtils.AppendToFile(sAddJFL, sJSONline)

                        'Bring forward Site Details too.
                        Dim sSite As String = myDB.Query("SELECT * FROM tblSite WHERE FOID=" & pelritoUtils.sqlTextDelim(sSiteFOID))
                        AddLogEntry("Retrive Site:" & sSite)
                        ' The site record takes _CLASS "RowSite" and the SiteFOID as its _FOID,
                        ' followed by every column of the tblSite row.
                        Dim sSiteJSON As String = "{" & mkJSONpair("_CLASS", "RowSite") & "," & mkJSONpair("_FOID", sSiteFOID) & "," & SQLResultsToJSN(sSite) & "}"
                        AddLogEntry("Site:" & sSiteJSON)
                        pelritoUtils.AppendToFile(sAddJFL, sSiteJSON)
                        nAddedLines += 1
                    End If
                End If
            End If
        Loop
        reader.Close()

    End Function

    ''' <summary>
    ''' Finds the tblImages row by bare file name and expects tab-separated SiteID, RangerArea and
    ''' FOID pairs in that order. It copies the image to
    ''' &lt;folder&gt;\&lt;area&gt;\&lt;siteID&gt;-&lt;FOID&gt;.JPG and stores that full path in
    ''' FilePath. For example, Lib\img1.JPG with SiteID 42, area North and FOID F9 becomes
    ''' Lib\North\42-F9.JPG. False leaves the original in place.
    ''' </summary>
    Private Function MoveJPGToNewLocation(myDB As pelritoDBaccess, sJPG As String) As Boolean
        Dim sSQL As String = "SELECT SiteID,RangerArea,FOID FROM tblImages WHERE FilePath=" & pelritoUtils.sqlTextDelim(System.IO.Path.GetFileName(sJPG))

        Dim sSiteInfo As String = myDB.Query(sSQL)

        If sSiteInfo = "" Then
            Return False
        Else
            Dim ssFullPairs() As String
            ssFullPairs = sSiteInfo.Split(vbTab)

            Dim tabSite, tabArea, tabFOID As String
            If ssFullPairs.Length < 2 Then
                Return False
            End If

            tabSite = ssFullPairs(0)
            tabArea = ssFullPairs(1)
            tabFOID = ssFullPairs(2)
            Dim nSiteID As Integer = pelritoUtils.getCSVFieldI(1, tabSite, ":")
            Dim sArea As String = pelritoUtils.getCSVField(1, tabArea, ":")
            Dim sFOID As String = pelritoUtils.getCSVField(1, tabFOID, ":")

            ' Without a positive site ID and an area name there is no target folder, so the photo
            ' is left where it is.
            If nSiteID <= 0 Or sArea = "" Then Return False

            Dim sNSP As String = System.IO.Path.GetDirectoryName(sJPG) & "\" & sArea

            ' CreateDirectory does nothing when the folder already exists, so repeated photos for
            ' one area share it.
            System.IO.Directory.CreateDirectory(sNSP)
            sNSP = sNSP & "\" & nSiteID.ToString & "-" & sFOID & ".JPG"

            If Not CopyFile(sJPG, sNSP) Then Return False

            'update the DBfields

            Dim sUpdate As String = "UPDATE tblImages SET FilePath=" & pelritoUtils.sqlTextDelim(sNSP) & " WHERE FOID=" & pelritoUtils.sqlTextDelim(sFOID)
            Try
                myDB.SimpleQuery(sUpdate)
            Catch ex As Exception
                Return False
            End Try
            Return True

        End If
    End Function

    ''' <summary>
    ''' Uses one connection for all photos in the library folder. GetFiles without a search option
    ''' lists only the top folder, so photos already moved into area subfolders are not picked up
    ''' again. An original is deleted only after its copy and database update succeeded.
    ''' </summary>
    Private Sub MoveandRenamePhotos(myExternalDB As pelritoExternalDataSourceDefinition)
        Dim sBase As String = GetMyDaldarixDesktopImageLibraryFolder
        Dim ssJPGS() As String = System.IO.Directory.GetFiles(sBase, "*.JPG")
        Dim myDB As New pelritoDBaccess(myExternalDB.sSourceFile)
        Dim sError As String = ""
        If Not myDB.KeepConnect(True) Then
            AddLogEntry("Errors Moving Photos:" & "Unable To Connect")
            Exit Sub
        End If

        For Each JPG As String In ssJPGS
            If MoveJPGToNewLocation(myDB, JPG) Then
                DeleteFile(JPG)
            End If
        Next

        myDB.KeepConnect(False)
    End Sub

    ''' <summary>
    ''' Appends to DeleteLogs\&lt;ShortReadableDate&gt;.TXT under the desktop data folder, creating
    ''' DeleteLogs first; one log file collects all deletions for a given date string.
    ''' </summary>
    Private Sub LogDeleteResults(sResults As String)
        Dim sFilePath As String = GetMyDaldarixDesktopDataFolder() & "\DeleteLogs\" & ShortReadableDate(Date.Now) & ".TXT"
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sFilePath))
        AppendToFile(sFilePath, sResults)
    End Sub

    ''' <summary>
    ''' Selects and logs the flagged rows before deleting them, so every removed row is recorded.
    ''' The flag match is case-insensitive through upper(deleteflag)='YES'. An empty select result,
    ''' including an unknown class, skips the DELETE.
    ''' </summary>
    Public Sub RemoveDeletes(sClass As String)
        Dim sSQLdelete As String = "DELETE FROM <TABLE> WHERE upper(deleteflag)=" & pelritoUtils.sqlTextDelim("YES")
        Dim sSQLget As String = "SELECT * FROM <TABLE> WHERE upper(deleteflag)=" & pelritoUtils.sqlTextDelim("YES")
        Dim sResults As String = SimpleQueryWithResults(sClass, sSQLget)
        If Not sResults = "" Then
            LogDeleteResults(sResults)
            SimpleQueryWithResults(sClass, sSQLdelete)
        End If
    End Sub

    ''' <summary>
    ''' Returns the first POINT found in the _GEOM values of the file. When there is none, the
    ''' result is a default-constructed dPT3d.
    ''' </summary>
    Private Function GetJobCentre(sJFL As String) As dPT3d
        Dim ptOut As New dPT3d

        Dim reader As New System.IO.StreamReader(sJFL)
        Do
            Dim sJSONline As String = reader.ReadLine
            If sJSONline Is Nothing Then Exit Do
            Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sJSONline)
            If sGeom.StartsWith("POINT") Then
                ptOut = pelritoMaths.WKTtoPT(sGeom)
                Exit Do
            End If
        Loop
        reader.Close()

        Return ptOut
    End Function

    ''' <summary>
    ''' The project file is named after its folder, so folder Job1 gives Job1\Job1.qgs. Every empty
    ''' &lt;extent&gt;&lt;/extent&gt; becomes a 1000-unit square around the job centre: centre
    ''' (1000,2000) gives xmin 500, ymin 1500, xmax 1500, ymax 2500. A file whose extent is already
    ''' filled is left unchanged.
    ''' </summary>
    Private Sub UpdateQGISProjectExtents(sSourceFolder As String, sNewName As String, sJFL As String)

        Dim sQGSFile As String = sSourceFolder & "\" & System.IO.Path.GetFileName(sSourceFolder) & ".qgs"
        If Not System.IO.File.Exists(sQGSFile) Then Exit Sub
        Dim sQGS As String = System.IO.File.ReadAllText(sQGSFile)

        Dim ptCentre As dPT3d = GetJobCentre(sJFL)
        Dim nBuffer As Double = 500

        Dim sNewExtents As String = "<extent>" & Environment.NewLine
        sNewExtents = sNewExtents & "<xmin>" & (ptCentre.X - nBuffer).ToString & "</xmin>" & Environment.NewLine
        sNewExtents = sNewExtents & "<ymin>" & (ptCentre.Y - nBuffer).ToString & "</ymin>" & Environment.NewLine
        sNewExtents = sNewExtents & "<xmax>" & (ptCentre.X + nBuffer).ToString & "</xmax>" & Environment.NewLine
        sNewExtents = sNewExtents & "<ymax>" & (ptCentre.Y + nBuffer).ToString & "</ymax>" & Environment.NewLine
        sNewExtents = sNewExtents & "</extent>"
        sQGS = sQGS.Replace("<extent></extent>", sNewExtents)
        System.IO.File.WriteAllText(sQGSFile, sQGS)
    End Sub

    ''' <summary>
    ''' Replaces "TEMPLATE." in each matched path, so TEMPLATE.qgs with sNewName "Job7" becomes
    ''' Job7.qgs.
    ''' </summary>
    Private Sub RenameMultipleFiles(sSourceFolder As String, sWildCard As String, sNewName As String)
        Dim sFileList() As String = System.IO.Directory.GetFiles(sSourceFolder, sWildCard)
        For Each sFile In sFileList
            Dim sFinalName As String = sFile.Replace("TEMPLATE.", sNewName & ".")
            pelritoUtils.RenameFile(sFile, sFinalName)
        Next
    End Sub

    ''' <summary>
    ''' Copies the folder holding the source database into a folder of the same name under
    ''' sFinalRootFolder. Only files missing from the target, plus every .sqlite file, are passed to
    ''' CopyFile, so the database files are refreshed on each commit and other files are copied only
    ''' once.
    ''' </summary>
    Private Sub CopyQGISProject(sSourceDB As String, sFinalRootFolder As String)
        Dim sSourcefolder As String = System.IO.Path.GetDirectoryName(sSourceDB)
        Dim sFinalfolder As String = sFinalRootFolder & "\" & System.IO.Path.GetFileName(sSourcefolder)

        System.IO.Directory.CreateDirectory(sFinalfolder)
        Dim sFilSources() As String = System.IO.Directory.GetFiles(sSourcefolder)

        For Each sFilS In sFilSources
            Dim sFilD As String = sFinalfolder & "\" & System.IO.Path.GetFileName(sFilS)
            If Not System.IO.File.Exists(sFilD) Or System.IO.Path.GetExtension(sFilD).ToLower = ".sqlite" Then
                CopyFile(sFilS, sFilD) 'Not Over-write
            End If
        Next
    End Sub

    ''' <summary>
    ''' Scans the whole JFL once for this source, comparing classes without regard to case. With
    ''' COMMITONLYEDITS left on, a line qualifies only if _EDITTED or, failing that, CaptureDate is
    ''' non-empty. A failed row is counted but does not stop the scan. A file that has no lines of
    ''' this class still returns True.
    ''' </summary>
    Private Function CommitJFLSingleFeatureType(myExternalDB As pelritoExternalDataSourceDefinition, sJFL As String) As Boolean
        Dim bSuccess As Boolean = True
        Dim nSkipCount As Integer = 0

        Dim myFileStream As System.IO.StreamReader = Nothing
        Dim sFirstLine As String = ""
        Dim nErrorCount As Integer = 0
        Try
            myFileStream = New System.IO.StreamReader(sJFL)
            Do
                Dim sJSONline As String = myFileStream.ReadLine
                If sJSONline Is Nothing Then Exit Do
                Dim sCLASS As String = pelritoUtils.ExtractJSONfield("_CLASS", sJSONline)

                Dim bEditTestTrue As Boolean = False
                If Not _bCommitOnlyEdits Then
                    bEditTestTrue = True
                Else
                    Dim sEdite = pelritoUtils.ExtractJSONfield("_EDITTED", sJSONline)
                    If sEdite = "" Then sEdite = pelritoUtils.ExtractJSONfield("CaptureDate", sJSONline)
                    If sEdite <> "" Then bEditTestTrue = True
                End If


                If sCLASS.ToUpper = myExternalDB.sClass.ToUpper And bEditTestTrue Then
                    If Not GenericCommitSingleRow(myExternalDB, sJSONline) Then
                        nErrorCount += 1
                        bSuccess = False
                    End If

                End If
                ' Keeps the form responsive, including the status label, during long files.
                Application.DoEvents()
            Loop
            myFileStream.Close()
        Catch ex As Exception
            If Not myFileStream Is Nothing Then
                myFileStream.Close()
            End If
            AddLogEntry("Major Commit Error:" & ex.Message)

            ShowError("Major Commit Error:" & ex.Message)
            Return False
        End Try


        ' Runs only when the COMPANY setting matches this value. These steps reopen the JFL, which
        ' is safe because the reader above has already been closed.
        If GetConfigSetting("COMPANY") = "PRITETOR" Then
            If myExternalDB.sClass = "Inspection" Then
                UpdateJoinedSiteIDs(myExternalDB, sJFL, myExternalDB.sClass, myExternalDB.sSourceTable)
            End If
            If myExternalDB.sClass = "Photos" Then
                UpdateJoinedSiteIDs(myExternalDB, sJFL, myExternalDB.sClass, myExternalDB.sSourceTable)
                MoveandRenamePhotos(myExternalDB)
            End If
        End If

        ' COPYQGISPROJECT holds the destination root; an empty setting skips the copy.
        If Not GetConfigSetting("COPYQGISPROJECT") = "" Then
            CopyQGISProject(myExternalDB.sSourceFile, GetConfigSetting("COPYQGISPROJECT"))
        End If

        ' The underlined summary line separates one source's commit from the next in the daily
        ' log.
        If nErrorCount = 0 Then
            AddLogEntry("SUMMARY:Commit Completed OK", True)
        Else
            AddLogEntry("SUMMARY:Commit Completed with:" & nErrorCount & " errors", True)
        End If



        Return bSuccess
    End Function

    ''' <summary>
    ''' The file holds records like {CLASS:"x",SOURCETYPE:"y",...}, with optional commas between
    ''' records. Newlines are removed and "}," is turned into "}", so splitting on "}" yields one
    ''' chunk per record; chunks with no CLASS, such as the empty tail, are dropped. A missing file
    ''' gives an empty list, so every caller then sees no sources.
    ''' </summary>
    Private Function CompileListofCommitableFeatures() As List(Of pelritoExternalDataSourceDefinition)
        Dim ssOut As New List(Of pelritoExternalDataSourceDefinition)

        Dim sFilePath As String = pelritoUtils.GetMyDaldarixDesktopDataFolder & "\K-Sources.TXT"
        If Not System.IO.File.Exists(sFilePath) Then Return ssOut
        Dim sSources As String = pelritoUtils.ReadCompleteFile(sFilePath)
        sSources = sSources.Replace(Environment.NewLine, "")
        sSources = sSources.Replace("},", "}")
        Dim recs() As String = sSources.Split("}")
        For Each rec In recs
            Dim sClass As String = pelritoUtils.ExtractJSONfield("CLASS", rec)
            If Not sClass = "" Then
                Dim eDef As New pelritoExternalDataSourceDefinition(sClass)
                eDef.sSourceType = pelritoUtils.ExtractJSONfield("SOURCETYPE", rec)
                eDef.sSourceFile = pelritoUtils.ExtractJSONfield("SOURCEFILE", rec)
                ' The <DESKTOPDATA> token is expanded on load. A definition saved back through
                ' SaveConnectionDetails is therefore written with the expanded path.
                If eDef.sSourceFile.Contains("<DESKTOPDATA>") Then eDef.sSourceFile = eDef.sSourceFile.Replace("<DESKTOPDATA>", pelritoUtils.GetMyDaldarixDesktopDataFolder)
                eDef.sSourceTable = pelritoUtils.ExtractJSONfield("SOURCETABLE", rec)
                eDef.sSourceFOID = pelritoUtils.ExtractJSONfield("SOURCEFOID", rec)
                eDef.sSourceGeometry = pelritoUtils.ExtractJSONfield("SOURCEGEOMETRY", rec)
                eDef.sHistoryFields = pelritoUtils.ExtractJSONfield("SOURCEHISTORY", rec)
                eDef.sLatestInspectionDetails = pelritoUtils.ExtractJSONfield("SOURCEINSPECTION", rec)
                eDef.sSourceINSERT = pelritoUtils.ExtractJSONfield("SOURCEINSERT", rec)
                ' These flags become True only for the exact value "1"; any other value leaves the
                ' constructor's False.
                If pelritoUtils.ExtractJSONfield("IS3D", rec) = "1" Then eDef.bIs3d = True
                If pelritoUtils.ExtractJSONfield("SOURCESSL", rec) = "1" Then eDef.bSSL = True
                If pelritoUtils.ExtractJSONfield("SOURCEAUTOPUBLISH", rec) = "1" Then eDef.bAutoPublish = True
                If pelritoUtils.ExtractJSONfield("SOURCEISAUTOQUERY", rec) = "1" Then eDef.bIsAutoQuery = True
                ssOut.Add(eDef)
            End If
        Next
        Return ssOut
    End Function

    ''' <summary>
    ''' Returns the first source whose class matches exactly, case included, or Nothing when there
    ''' is none.
    ''' </summary>
    Private Function LoadIndividualDataSource(sClass As String) As pelritoExternalDataSourceDefinition
        Dim sources As List(Of pelritoExternalDataSourceDefinition) = CompileListofCommitableFeatures()
        If sources.Count > 0 Then
            For Each src In sources
                If sClass = src.sClass Then Return src
            Next
            Return Nothing
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Commits the file once per source, in file order, setting up that source's JPG options first.
    ''' The JFL is deleted only when every source returned True. Otherwise it stays for the next
    ''' run, which commits all its lines again. The return value is the number of successful
    ''' sources, e.g. 2 when 2 of 3 succeed, and 0 when no sources are defined.
    ''' </summary>
    Public Function CommitMixedJFL(sJFL As String) As Integer
        Dim ssSources As List(Of pelritoExternalDataSourceDefinition) = CompileListofCommitableFeatures()
        If ssSources.Count > 0 Then
            Dim nCountSuccess As Integer = 0
            Dim dtThen As Date = DateSerial(1970, 1, 1)
            Dim sThen As String = ""
            Dim sNumErrs As String = ""
            For Each src In ssSources
                AddLogEntry("Checking:" & src.sClass)
                Dim sPhotoSourceFolder As String = System.IO.Path.GetDirectoryName(src.sSourceFile)
                _myExportHelper.ReadJPGOptions(sPhotoSourceFolder)
                AddLogEntry("COMMITING:" & src.sClass & " updates")
                lblStatus.Text = "Commiting " & System.IO.Path.GetFileName(sJFL) & " Feature " & src.sClass
                ' Pauses one second before each source.
                pauseForSecs(1)
                If CommitJFLSingleFeatureType(src, sJFL) Then nCountSuccess += 1
            Next
            If nCountSuccess = ssSources.Count Then DeleteFile(sJFL)
            Return nCountSuccess
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Maps a class name, case-insensitive, to the column holding its subtype. MultiSourceSelect
    ''' uses it for &lt;SUBTYPE&gt; and as the field passed to CreateNewIDs. Unknown classes give
    ''' "", which leaves &lt;SUBTYPE&gt; untouched.
    ''' </summary>
    Private Function GuessSubType(sClass As String)
        Select Case sClass.ToUpper
            Case "BUILDING LINES"
                Return "StructureType"
            Case "BUILDING POINTS"
                Return "StructureType"
            Case "CARRIAGEWAY LINES"
                Return "CarriagewayLineType"
            Case "CARRIAGEWAY POINTS"
                Return "CarriagewayPointType"
            Case "GULLIES"
                ' Unlike the other cases, this returns a double-quoted literal rather than a
                ' column name.
                Return """Gully"""
            Case "HERITAGE"
                Return "HeritageType"
            Case "MARKINGS LINES"
                Return "MarkingLineType"
            Case "MARKINGS POINTS"
                Return "MarkingType"
            Case "MARKINGS POLYGONS"
                Return "MarkingType"
            Case "MISC EQUIPMENT"
                Return "EquipmentType"
            Case "PARKING POLYGONS"
                Return "ParkingType"
            Case "PARKING SIGNS"
                Return "ParkingSignType"
            Case "PLANTING"
                Return "PlantType"
            Case "REFUSE"
                Return "RefuseType"
            Case "REGULATORY SIGNS"
                Return "RegulatoryType"
            Case "STREET FURNITURE LINES"
                Return "FurnitureType"
            Case "STREET FURNITURE"
                Return "FurnitureType"
            Case "STREET FURNITURE POLYGONS"
                Return "FurnitureType"
            Case "STREET LIGHTING"
                Return "LightingType"
            Case "UTILITIES"
                Return "UtilityType"
            Case "WARNING SIGNS"
                Return "WarningType"
            Case "TRANSPORT POINTS"
                Return "TransportPointType"
            Case "TRANSPORT LINES"
                Return "TransportLineType"
            Case "TRANSPORT POLYGONS"
                Return "TransportPolygonType"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Gives rows of one subclass that have an empty UniqueID and a FOID without "-" an ID built
    ''' from the FOID. The first 5 characters with zeros trimmed from both ends are followed by the
    ''' last 6 characters as a number padded to 7 digits. For example, "AB000123456" gives "AB" and
    ''' 123456, so "AB0123456". FOIDs shorter than 7 characters are skipped.
    ''' </summary>
    Private Sub ApplyFixedIDs(sClass As String, sSubtypeField As String, sSubClass As String)

        Dim sSQLGetRows As String = "SELECT FOID FROM <DATASOURCE> WHERE " & sSubtypeField & "=" & sqlTextDelim(sSubClass) & " AND UniqueID ='' AND foid NOT LIKE '%-%'"

        Dim sResult As String = SimpleQueryWithResults(sClass, sSQLGetRows)
        If sResult = "" Then Exit Sub

        Dim ssRows() As String = sResult.Split(Environment.NewLine)
        For Each sRow In ssRows
            ' Each result row is tab-separated "column:value" pairs; the first pair holds the
            ' FOID.
            Dim sCRid As String = pelritoUtils.getCSVField(0, sRow, vbTab)
            If sCRid = "" Then Continue For
            Dim sFOID As String = pelritoUtils.getCSVField(1, sCRid, ":")
            If sFOID.Length < 7 Then Continue For
            Dim iSeed As Integer = ToInt(sFOID.Substring(sFOID.Length - 6))
            Dim NewVal As String = sFOID.Substring(0, 5).Trim("0"c) & iSeed.ToString("0000000")
            Dim sUpdate As String = "UPDATE <DATASOURCE> SET UniqueID = " & sqlTextDelim(NewVal) & " WHERE FOID=" & sqlTextDelim(sFOID)
            SimpleQueryWithResults(sClass, sUpdate)
        Next
    End Sub

    ''' <summary>
    ''' The file in the temp folder is split into sections. A line containing ":" starts a section
    ''' and is tested against sClass by its text before ":". Lines containing "," but no ":" are
    ''' "subclass,prefix" entries that are collected only inside the matching section. For example,
    ''' "Gullies:" followed by "Gully,GY" returns ["Gully,GY"] for class Gullies.
    ''' </summary>
    Private Function ReadAllSubClassDefs(sClass As String) As List(Of String)
        Dim ssOut As New List(Of String)
        Dim sFile As String = GetTempFolder() & "\AsignUniqueIDsubfields.txt"
        Dim ssLines As List(Of String) = ReadAllLines(sFile)
        Dim bIsZeeClass As Boolean = False
        For Each sLine In ssLines
            If sLine.Contains(":") Then
                bIsZeeClass = False
                If getCSVField(0, sLine, ":") = sClass Then bIsZeeClass = True
            ElseIf sLine.Contains(",") Then
                If bIsZeeClass Then ssOut.Add(sLine)
            End If
        Next
        Return ssOut
    End Function

    ''' <summary>
    ''' For each subclass with a usable prefix, finds the highest existing UniqueID with that prefix
    ''' by text order and reads its last 6 characters as the counter. Each row with a null or empty
    ''' UniqueID then gets prefix plus the next counter value as 7 digits. For example, highest
    ''' "GY0000041" gives 41, so the next rows get GY0000042, GY0000043 and so on. Subclass names
    ''' containing "%" are matched with LIKE instead of "=".
    ''' </summary>
    Private Sub CreateNewIDs(sClass As String, sSubtypeField As String)

        Dim ssSubClassDefs As List(Of String) = ReadAllSubClassDefs(sClass)

        For Each sSubClass In ssSubClassDefs
            Console.WriteLine(sSubClass)
            Dim sSub As String = pelritoUtils.getCSVField(0, sSubClass, ",")
            Dim sPrefix As String = pelritoUtils.getCSVField(1, sSubClass, ",")
            ' An empty prefix or "???" means no ID scheme for that subclass, so it is skipped.
            If sPrefix = "???" Or sPrefix = "" Then Continue For

            'Get Highest Numerical
            Dim sSQLFindHighest As String = "SELECT TOP 1 UniqueID FROM <DATASOURCE> WHERE UniqueID<>''  AND " & sSubtypeField & "=" & sqlTextDelim(sSub) & " AND UniqueID LIKE " & sqlTextDelim(sPrefix & "%") & " ORDER BY UniqueID DESC"
            If sSub.Contains("%") Then
                sSQLFindHighest = "SELECT TOP 1 UniqueID FROM <DATASOURCE> WHERE UniqueID<>''  AND " & sSubtypeField & " LIKE " & sqlTextDelim(sSub) & " AND UniqueID LIKE " & sqlTextDelim(sPrefix & "%") & " ORDER BY UniqueID DESC"
            End If

            Dim sresult As String = SimpleQueryWithResults(sClass, sSQLFindHighest)

            ' When no matching ID exists yet, numbering starts at 1.
            Dim nOldCeiling As Integer = 0
            If sresult <> "" Then
                Dim sMax As String = pelritoUtils.getCSVField(0, sresult, vbTab)
                Dim sMaxVal As String = pelritoUtils.getCSVField(1, sMax, ":")
                nOldCeiling = ToInt(sMaxVal.Substring(sMaxVal.Length - 6))
            End If

            Console.WriteLine("Start at " & nOldCeiling)
            Dim sSQLFindNulls As String = "SELECT FOID FROM <DATASOURCE> WHERE (UniqueID is null or UniqueID='') AND " & sSubtypeField & "=" & sqlTextDelim(sSub)
            If sSub.Contains("%") Then
                sSQLFindNulls = "SELECT FOID FROM <DATASOURCE> WHERE (UniqueID is null or UniqueID='') AND " & sSubtypeField & " LIKE " & sqlTextDelim(sSub)
            End If
            Dim sMissResults As String = SimpleQueryWithResults(sClass, sSQLFindNulls)
            If sMissResults = "" Then Continue For
            Dim ssGaps() As String = sMissResults.Split(Environment.NewLine)
            For Each GapRow In ssGaps
                If GapRow = "" Then Continue For
                ' The counter is advanced before the row's FOID is checked, so a row with an empty
                ' first field still uses up a number.
                nOldCeiling += 1
                Dim sCRid As String = pelritoUtils.getCSVField(0, GapRow, vbTab)
                If sCRid = "" Then Continue For
                Dim sFOID As String = pelritoUtils.getCSVField(1, sCRid, ":")
                Dim NewVal As String = sPrefix & nOldCeiling.ToString("0000000")
                Dim sUpdate As String = "UPDATE <DATASOURCE> SET UniqueID = " & sqlTextDelim(NewVal) & " WHERE FOID=" & sqlTextDelim(sFOID)
                SimpleQueryWithResults(sClass, sUpdate)

            Next

        Next


    End Sub

    ''' <summary>
    ''' The prefix is the text before the first "0". The number is taken from the last 6 characters,
    ''' or for 4 and 5 character refs from the text after the prefix, and the ref is rebuilt as
    ''' prefix plus 7 digits. For example, "AB012345" gives "AB" and 12345, so "AB0012345". Refs
    ''' shorter than 4 characters give "". A ref starting with "0" shows a message box and also
    ''' gives "".
    ''' </summary>
    Private Function FixSingleCrossRef(sWrongRef As String) As String
        If sWrongRef.Length < 4 Then Return ""
        Dim sPrefix As String = pelritoUtils.getCSVField(0, sWrongRef, "0")
        Dim sBad As String = sWrongRef.Substring(If(sWrongRef.Length < 6, sPrefix.Length, sWrongRef.Length - 6))
        If sPrefix = "" Or sBad = "" Then MsgBox("Realy Wrong") : Return ""
        Dim nNum As Integer = ToInt(sBad)
        Return sPrefix & nNum.ToString("0000000")
    End Function

    ''' <summary>
    ''' Splits the results on line feeds and reads the FOID: and CROSSREF: pairs of each line,
    ''' case-insensitively. When both are present, each ";"-separated ref is rebuilt by
    ''' FixSingleCrossRef and empty results are dropped, so "AB012345;Q1" becomes "AB0012345". Then
    ''' an "SFU&lt;tab&gt;class&lt;tab&gt;FOID&lt;tab&gt;CrossRef&lt;tab&gt;value" row is appended
    ''' to the report.
    ''' </summary>
    Private Sub WriteBrilatecFix(sClass As String, sMultiSQLReport As String, ByRef sResuls As String)
        Dim sAllLines() As String = sResuls.Split(New [Char]() {ChrW(10)})
        For Each sEndToBeChecked In sAllLines
            Dim sFOID As String = ""
            Dim sCrossref As String = ""
            Dim sFields() As String = sEndToBeChecked.Split(vbTab)
            Dim iMax As Integer = sFields.Length - 1
            For i = 0 To iMax
                If sFields(i).ToUpper.StartsWith("FOID:") Then
                    sFOID = pelritoUtils.getCSVField(1, sFields(i), ":")
                ElseIf sFields(i).ToUpper.StartsWith("CROSSREF:") Then
                    sCrossref = pelritoUtils.getCSVField(1, sFields(i), ":")
                End If
            Next
            If Not sFOID = "" And Not sCrossref = "" Then
                Dim sFinalCrossRef As String = ""
                Dim ssCrossers() As String = sCrossref.Split(";")
                For Each sCrosser In ssCrossers
                    If sCrosser <> "" Then
                        Dim sREPAIRCross As String = FixSingleCrossRef(sCrosser)
                        If sREPAIRCross <> "" Then
                            sFinalCrossRef = sFinalCrossRef & sREPAIRCross & ";"
                        End If
                    End If
                Next

                sFinalCrossRef = sFinalCrossRef.Trim(";"c)
                Dim sFixRow As String = "SFU" & vbTab & sClass & vbTab & sFOID & vbTab & "CrossRef" & vbTab & sFinalCrossRef
                AppendToFile(sMultiSQLReport, sFixRow)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Runs one SQL template against every defined source, with &lt;TABLE&gt; set to the source
    ''' table and &lt;SUBTYPE&gt; set from GuessSubType. sFunc picks the action: "" executes the
    ''' statement, REPORT appends the results to MultiSQLReport.txt, FIXLINKS writes cross-ref
    ''' repair rows, UNQAEDLIST executes once per cached item, and ADDUID runs CreateNewIDs. The
    ''' returned count comes from the last statement executed, not a total.
    ''' </summary>
    Public Function MultiSourceSelect(sMultiSQL As String, sFunc As String) As Integer
        Dim ssCache As List(Of String) = Nothing

        ' A template containing <UNQAEDLIST> forces the cache mode whatever sFunc was passed.
        If sFunc = "UNQAEDLIST" Or sMultiSQL.Contains("<UNQAEDLIST>") Then
            ssCache = pelritoUtils.ReadAllLines(pelritoUtils.GetMyDaldarixFolder & "\Cache\Sites Not QAd.txt")
            sFunc = "UNQAEDLIST"
        End If


        Dim ssSources As List(Of pelritoExternalDataSourceDefinition) = CompileListofCommitableFeatures()
        If ssSources.Count > 0 Then
            Dim nCountSuccess As Integer = 0

            Dim sMultiSQLReport As String = GetTempFolder() & "\MultiSQLReport.txt"
            ' The report is deleted first, so it holds only this run's output.
            DeleteFile(sMultiSQLReport)
            For Each src In ssSources
                AddLogEntry("Updating:" & src.sClass)
                Dim myDB As New pelritoDBaccess(src.sSourceFile)
                Dim sSQL As String = sMultiSQL.Replace("<TABLE>", src.sSourceTable)
                Dim sSubType As String = GuessSubType(src.sClass)
                If Not sSubType = "" Then sSQL = sSQL.Replace("<SUBTYPE>", sSubType)
                If sFunc = "" Then
                    nCountSuccess = myDB.SimpleQuery(sSQL)
                ElseIf sFunc = "REPORT" Then
                    ' Goes through SimpleQueryWithResults by class, which reloads the definition
                    ' and replaces any remaining placeholders; the myDB created above is not used
                    ' here.
                    Dim sRes As String = SimpleQueryWithResults(src.sClass, sSQL)
                    AppendToFile(sMultiSQLReport, sRes)
                ElseIf sFunc = "FIXLINKS" Then
                    Dim sRes As String = SimpleQueryWithResults(src.sClass, sSQL)
                    If Not sRes = "" Then WriteBrilatecFix(src.sClass, sMultiSQLReport, sRes)
                ElseIf sFunc = "UNQAEDLIST" Then
                    For Each item In ssCache
                        ' Each cache line is quoted with sqlTextDelim and put in place of
                        ' <UNQAEDLIST>, giving one statement per item.
                        Dim sSQLModFunc As String = sSQL.Replace("<UNQAEDLIST>", sqlTextDelim(item))
                        nCountSuccess = myDB.SimpleQuery(sSQLModFunc)
                    Next
                ElseIf sFunc = "ADDUID" Then
                    CreateNewIDs(src.sClass, sSubType)
                End If
                ' Beeps once per source as audible progress.
                Beep()
            Next
            Return nCountSuccess
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Parses records the same way as CompileListofCommitableFeatures. Parameters are read from
    ''' PARAM1 upward and stop at the first missing PARAMnNAME, so PARAM1 plus PARAM3 yields only
    ''' PARAM1. Each parameter is stored as "name:list".
    ''' </summary>
    Private Function CompileListofQueries() As List(Of pelritoExternalDataSourceQueries)
        Dim ssOut As New List(Of pelritoExternalDataSourceQueries)

        Dim sFilePath As String = pelritoUtils.GetMyDesktopQueriesFile
        If Not System.IO.File.Exists(sFilePath) Then Return ssOut
        Dim sSources As String = pelritoUtils.ReadCompleteFile(sFilePath)
        sSources = sSources.Replace(Environment.NewLine, "")
        sSources = sSources.Replace("},", "}")
        Dim recs() As String = sSources.Split("}")
        For Each rec In recs
            rec = rec.Trim
            Dim sName As String = pelritoUtils.ExtractJSONfield("NAME", rec)
            If Not sName = "" Then
                Dim eDef As New pelritoExternalDataSourceQueries(sName)
                eDef.sQuery = pelritoUtils.ExtractJSONfield("QUERY", rec)
                eDef.sDataSource = pelritoUtils.ExtractJSONfield("DATASOURCE", rec)
                Dim nParams As Integer = 1
                Do
                    Dim sParam As String = pelritoUtils.ExtractJSONfield("PARAM" & nParams & "NAME", rec)
                    If sParam = "" Then Exit Do
                    Dim sList As String = pelritoUtils.ExtractJSONfield("PARAM" & nParams & "LIST", rec)
                    eDef.sParams.Add(sParam & ":" & sList)
                    nParams += 1
                    Dim bDoingthis As Boolean = True
                Loop

                ssOut.Add(eDef)
            End If
        Next
        Return ssOut
    End Function

    ''' <summary>
    ''' Query names in file order; an empty list when the queries file is missing.
    ''' </summary>
    Public Function GetListOfExternalQueries() As List(Of String)
        Dim ssOut As New List(Of String)

        Dim sources As List(Of pelritoExternalDataSourceQueries) = CompileListofQueries()
        If sources.Count > 0 Then
            For Each src In sources
                ssOut.Add(src.sName)
            Next
            Return ssOut
        End If
        Return ssOut
    End Function

    ''' <summary>
    ''' Source class names in K-Sources.TXT order; an empty list when the file is missing.
    ''' </summary>
    Public Function GetListOfExternalSources() As List(Of String)
        Dim ssOut As New List(Of String)

        Dim sources As List(Of pelritoExternalDataSourceDefinition) = CompileListofCommitableFeatures()
        If sources.Count > 0 Then
            For Each src In sources
                ssOut.Add(src.sClass)
            Next
            Return ssOut
        End If
        Return ssOut
    End Function

    ''' <summary>
    ''' Copies the stored settings into the ByRef arguments. An unknown class returns False and
    ''' leaves them unchanged.
    ''' </summary>
    Public Function GetIndividualSourceDetails(sName As String, ByRef sType As String, ByRef sFile As String, ByRef sTable As String, ByRef sFoidField As String, ByRef sGeomFields As String, ByRef bAutoPublish As Boolean, ByRef bIsAutoQuery As Boolean, ByRef bIs3D As Boolean) As Boolean
        Dim thisDefinition As pelritoExternalDataSourceDefinition = LoadIndividualDataSource(sName)
        If thisDefinition Is Nothing Then Return False
        sType = thisDefinition.sSourceType
        sFile = thisDefinition.sSourceFile
        sTable = thisDefinition.sSourceTable
        sFoidField = thisDefinition.sSourceFOID
        sGeomFields = thisDefinition.sSourceGeometry
        bAutoPublish = thisDefinition.bAutoPublish
        bIsAutoQuery = thisDefinition.bIsAutoQuery
        bIs3D = thisDefinition.bIs3d
        Return True
    End Function


    Public Function GetDataSourceType(sDataSourceName As String, ByRef sDataSourceType As String) As Boolean
        Dim thisDefinition As pelritoExternalDataSourceDefinition = LoadIndividualDataSource(sDataSourceName)
        If thisDefinition Is Nothing Then Return False
        sDataSourceType = thisDefinition.sSourceType
        Return True
    End Function


    ''' <summary>
    ''' Same lookup as GetIndividualSourceDetails, returning the history, inspection and INSERT
    ''' settings.
    ''' </summary>
    Public Function GetIndividualSourceHistoryDetails(sName As String, ByRef sHistoryFields As String, ByRef sInspectionDetails As String, ByRef sINSERTSyntax As String) As Boolean
        Dim thisDefinition As pelritoExternalDataSourceDefinition = LoadIndividualDataSource(sName)
        If thisDefinition Is Nothing Then Return False
        sHistoryFields = thisDefinition.sHistoryFields
        sInspectionDetails = thisDefinition.sLatestInspectionDetails
        sINSERTSyntax = thisDefinition.sSourceINSERT
        Return True
    End Function

    ''' <summary>
    ''' Returns the first query whose name matches exactly, or Nothing.
    ''' </summary>
    Private Function LoadIndividualQuery(sName) As pelritoExternalDataSourceQueries
        Dim sources As List(Of pelritoExternalDataSourceQueries) = CompileListofQueries()
        For Each src In sources
            If sName = src.sName Then Return src
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Clears the caller's list, then points the ByRef variable at the definition's freshly loaded
    ''' list. An unknown name returns 0 with the list left empty.
    ''' </summary>
    Public Function GetQueryParamaters(sName As String, ByRef sParams As List(Of String)) As Integer
        sParams.Clear()
        Dim thisQuery As pelritoExternalDataSourceQueries = LoadIndividualQuery(sName)
        If thisQuery Is Nothing Then Return 0
        sParams = thisQuery.sParams
        Return sParams.Count
    End Function

    ''' <summary>
    ''' Finds a record only in the exact layout "{", a newline, then NAME:"name" first; any other
    ''' layout returns the text unchanged. The cut runs from one character before that brace up to
    ''' the next "{". When the record is last, everything from it to the end is dropped.
    ''' </summary>
    Private Function RemoveExistingDefintion(sContents As String, sName As String) As String

        Dim nStart As Integer = sContents.IndexOf("{" & Environment.NewLine & "NAME:""" & sName & """")
        If nStart < 0 Then Return sContents
        Dim nNextStart As Integer = sContents.IndexOf("{", nStart + 1)
        Dim sout As String = ""
        If (nStart > 0) Then
            sout = sContents.Substring(0, nStart - 1)
        End If
        If (nNextStart > 0) Then
            sout = sout & sContents.Substring(nNextStart)
        End If
        Return sout

    End Function

    ''' <summary>
    ''' Replaces the named definition; an empty sDefinition just deletes it. The whole file is
    ''' rewritten on each call, and True is always returned.
    ''' </summary>
    Public Function SaveUpdatedQuery(sName As String, sDefinition As String) As Boolean
        Dim sFilePath As String = pelritoUtils.GetMyDesktopQueriesFile
        Dim sAll As String = pelritoUtils.ReadCompleteFile(sFilePath)
        sAll = RemoveExistingDefintion(sAll, sName)
        sAll = sAll.Trim(Environment.NewLine)
        If Not sDefinition = "" Then sAll = sAll & Environment.NewLine & sDefinition
        pelritoUtils.WriteCompleteFile(sFilePath, sAll)
        Return True
    End Function

    Public Function GetQueryDataSource(sName As String) As String
        Dim thisQuery As pelritoExternalDataSourceQueries = LoadIndividualQuery(sName)
        If thisQuery Is Nothing Then Return ""
        Return thisQuery.sDataSource
    End Function
    Public Function GetQueryDefinition(sName As String) As String
        Dim thisQuery As pelritoExternalDataSourceQueries = LoadIndividualQuery(sName)
        If thisQuery Is Nothing Then Return ""
        Return thisQuery.sQuery
    End Function

    ''' <summary>
    ''' With no JFL, the query is executed as a statement and SimpleQuery's count is returned. With
    ''' a JFL, the file is rebuilt from the query results. A comma in the geometry expression means
    ''' two coordinate columns, "LAT,LNG" if the expression contains "Lat" (case-sensitive) and
    ''' "E,N" otherwise; anything else is read as WKT.
    ''' </summary>
    Private Function PerformOLEDBQuery(myExternalDB As pelritoExternalDataSourceDefinition, sQuery As String, sJFL As String) As Integer
        Dim nCountSuccess As Integer = 0
        Dim myDB As New pelritoDBaccess(myExternalDB.sSourceFile)
        If sJFL = "" Then
            nCountSuccess = myDB.SimpleQuery(sQuery)
        Else
            Dim sGeom As String = "WKT"
            If myExternalDB.sSourceGeometry.Contains(",") Then
                If myExternalDB.sSourceGeometry.Contains("Lat") Then
                    sGeom = "LAT,LNG"
                Else
                    sGeom = "E,N"
                End If
            End If
            nCountSuccess = myDB.RebuildJFLfromDBquery(sJFL, sQuery, myExternalDB.sClass, sGeom)
        End If
        Return nCountSuccess
    End Function

    ''' <summary>
    ''' Always writes the assignment query's results to sJFL, choosing the geometry mode the same
    ''' way as PerformOLEDBQuery.
    ''' </summary>
    Private Function FetchNextAssignment(clsQuery As pelritoExternalDataSourceQueries, sJFL As String) As Integer

        Dim nCountSuccess As Integer = 0
        Dim myExternalDB As pelritoExternalDataSourceDefinition = LoadIndividualDataSource(clsQuery.sDataSource)
        Dim myDB As New pelritoDBaccess(myExternalDB.sSourceFile)
        Dim sQuery As String = clsQuery.sQuery
        Dim sGeom As String = "WKT"
        If myExternalDB.sSourceGeometry.Contains(",") Then
            If myExternalDB.sSourceGeometry.Contains("Lat") Then
                sGeom = "LAT,LNG"
            Else
                sGeom = "E,N"
            End If
        End If
        nCountSuccess = myDB.RebuildJFLfromDBquery(sJFL, sQuery, myExternalDB.sClass, sGeom)
        Return nCountSuccess
    End Function

    ''' <summary>
    ''' Marks the job row by setting Sent to "Y" on the row whose FOID column equals sJobID.
    ''' </summary>
    Private Function SetJobIDasSent(sDataSource As String, sJobID As String) As Boolean
        Dim thisExt As pelritoExternalDataSourceDefinition = LoadIndividualDataSource(sDataSource)
        Dim myDB As New pelritoDBaccess(thisExt.sSourceFile)
        Return myDB.UpdateSingleField(thisExt.sSourceTable, thisExt.sSourceFOID, sJobID, "Sent", "Y", True)
    End Function

    ''' <summary>
    ''' Writes the assignment query's rows to NextAssignment.JFL in the temp folder; no rows gives
    ''' "". Inspector and _FOID are read from the file text, and the job is saved as
    ''' Outbox\&lt;Inspector&gt;\&lt;DataSource&gt;-&lt;JobID&gt;.JFL with the header line first.
    ''' The job is then marked sent, and the returned ID looks like "Jobs-17" for data source Jobs
    ''' and FOID 17.
    ''' </summary>
    Public Function BuildNextAssignment(sAssignmentQuery As String) As String
        Dim thisSourceQuery As pelritoExternalDataSourceQueries = LoadIndividualQuery(sAssignmentQuery)

        Dim sJFLfile As String = pelritoUtils.GetTempFolder & "\NextAssignment.JFL"
        Dim nNum As Integer = FetchNextAssignment(thisSourceQuery, sJFLfile)
        If nNum < 1 Then Return ""

        Dim sJFL As String = pelritoUtils.ReadCompleteFile(sJFLfile)
        Dim sInspector As String = ExtractJSONfield("Inspector", sJFL)
        Dim sJOBID As String = ExtractJSONfield("_FOID", sJFL)
        Dim sfinalSaveFolder As String = pelritoUtils.GetMyDaldarixDesktopDataFolder & "\Outbox\" & sInspector
        Dim sDSID As String = thisSourceQuery.sDataSource & "-" & sJOBID

        Dim sFLS As String = pelritoUtils.GetConfigSetting("AUTOASSIGNFEATURELIST")

        System.IO.Directory.CreateDirectory(sfinalSaveFolder)
        Dim sHeader As String = ExportHelper.mkJobHeader(sDSID, sInspector, "")
        ' Drops the header's last two characters, then appends FeatureList with the
        ' AUTOASSIGNFEATURELIST value and closes it again with "},".
        If sFLS <> "" Then sHeader = sHeader.Substring(0, sHeader.Length - 2) & ",FeatureList:""" & sFLS & """},"
        Dim sJobFile As String = sfinalSaveFolder & "\" & sDSID & ".JFL"
        pelritoUtils.WriteCompleteFile(sJobFile, sHeader & Environment.NewLine & sJFL)

        SetJobIDasSent(thisSourceQuery.sDataSource, sJOBID)

        Return sDSID

    End Function

    ''' <summary>
    ''' "||" separates several statements, which run in order on one kept-open connection. Empty
    ''' pieces are skipped, and only the last statement's result is returned. An exception is shown
    ''' with the query text and gives "".
    ''' </summary>
    Private Function PerformOLEDBQueryWithResults(myExternalDB As pelritoExternalDataSourceDefinition, sQuery As String) As String
        Dim sRes As String = ""
        Try
            Dim myDB As New pelritoDBaccess(myExternalDB.sSourceFile)
            If sQuery.Contains("||") Then
                sQuery = sQuery.Replace("||", vbTab)
                Dim ssQueries() As String
                ssQueries = sQuery.Split(vbTab)
                myDB.KeepConnect(True)
                For Each sq In ssQueries
                    If sq = "" Then Continue For
                    sRes = myDB.Query(sq)
                Next
                myDB.KeepConnect(False)
            Else
                sRes = myDB.Query(sQuery)
            End If
        Catch ex As Exception
            ShowError("Query Errored:" & ex.Message & Environment.NewLine & sQuery)
            Return ""
        End Try
        Return sRes
    End Function

    ''' <summary>
    ''' The year count is measured from 2014, and periods run from September to August. With nYear =
    ''' 2, September to November give Y2Q1 and December gives Y2Q2. January and February give Y1Q2,
    ''' March to May Y1Q3, and June to August Y1Q4. Years up to 2014 give "UNK".
    ''' </summary>
    Private Function CalcPeriod(dtVisted As Date) As Object
        Dim SOUT As String = "UNK"
        Dim nYear As Integer = dtVisted.Year - 2014
        Dim nMonth As Integer = dtVisted.Month
        If nYear > 0 Then
            If nMonth = 9 Or nMonth = 10 Or nMonth = 11 Then
                SOUT = "Y" & nYear & "Q1"
            End If
            If nMonth = 12 Then
                SOUT = "Y" & nYear & "Q2"
            End If
            If nMonth = 1 Or nMonth = 2 Then
                SOUT = "Y" & (nYear - 1) & "Q2"
            End If
            If nMonth = 3 Or nMonth = 4 Or nMonth = 5 Then
                SOUT = "Y" & (nYear - 1) & "Q3"
            End If
            If nMonth = 6 Or nMonth = 7 Or nMonth = 8 Then
                SOUT = "Y" & (nYear - 1) & "Q4"
            End If
        End If
        Return SOUT
    End Function

    ''' <summary>
    ''' Rewrites the JFL in place, line by line. "AnyDefect" sets AnyDefect to "True" when
    ''' Gully_Trapped is "YES" or any other listed field is non-empty and not NONE or NA; otherwise
    ''' the line's own value is kept. "CalcAge,&lt;field&gt;" sets Age to whole days since that
    ''' date, using a fixed fallback when the date is empty, and sets Period from CalcPeriod.
    ''' </summary>
    Private Sub InsertComboFieldIntoData(sJFL As String, sComboFunction As String)
        If sComboFunction = "AnyDefect" Then

            Dim sDefectList As String = ""
            sDefectList = "Gully_Trapped,Gully_Defect_Lid,Gully_Defect_Pot,Gully_Defect_Blockage"
            Dim fsCalcIn() As String = sDefectList.Split(","c)

            ' All lines must be read before the StreamWriter opens the same path, because opening
            ' it truncates the file.
            Dim srcLines() As String = IO.File.ReadAllLines(sJFL)
            Dim streamtgt As New IO.StreamWriter(sJFL)

            For Each jsn In srcLines
                Dim soutCalc As String = ""
                For Each fld As String In fsCalcIn
                    Dim val As String = pelritoUtils.ExtractJSONfield(fld, jsn)
                    If fld = "Gully_Trapped" Then
                        If val = "YES" Then soutCalc = "True"
                    Else
                        If Not val = "" And Not val = "NONE" And Not val = "NA" Then soutCalc = "True"
                    End If
                Next

                If soutCalc <> "" Then
                    jsn = pelritoUtils.ReplaceJSONfield("AnyDefect", soutCalc, jsn)
                End If
                streamtgt.WriteLine(jsn)
            Next
            streamtgt.Close()
        ElseIf sComboFunction.StartsWith("CalcAge") Then
            Dim sDatefield As String = pelritoUtils.getCSVField(1, sComboFunction, ",")

            Dim srcLines() As String = IO.File.ReadAllLines(sJFL)
            Dim streamtgt As New IO.StreamWriter(sJFL)

            For Each jsn In srcLines
                Dim sCap As String = pelritoUtils.ExtractJSONfield(sDatefield, jsn)
                If sCap = "" Then sCap = "01/01/2000"
                Dim dtCap As Date = ToDate(sCap)
                ' TotalDays is a Double, and assigning it to an Integer rounds it to the nearest
                ' day.
                Dim nAge As Integer = Date.Today.Subtract(dtCap).TotalDays
                jsn = pelritoUtils.ReplaceJSONfield("Age", nAge.ToString, jsn)

                Dim sPeriod As String = CalcPeriod(dtCap)
                jsn = pelritoUtils.ReplaceJSONfield("Period", sPeriod, jsn)

                streamtgt.WriteLine(jsn)
            Next
            streamtgt.Close()
        End If


    End Sub

    ''' <summary>
    ''' Returns -1 for "internal" and unknown types; the four database types share
    ''' PerformOLEDBQuery. The CALCULATIONFIELD step runs whenever a JFL path was given, whatever
    ''' the query returned.
    ''' </summary>
    Private Function GenericPerformSourceQuery(myExternalDB As pelritoExternalDataSourceDefinition, sQuery As String, sJFL As String) As Integer
        Dim nCountSuccess As Integer = -1
        If myExternalDB.sSourceType = "internal" Then

        ElseIf myExternalDB.sSourceType = "ACCESS" Then
            nCountSuccess = PerformOLEDBQuery(myExternalDB, sQuery, sJFL)
        ElseIf myExternalDB.sSourceType = "SQL" Then
            nCountSuccess = PerformOLEDBQuery(myExternalDB, sQuery, sJFL)
        ElseIf myExternalDB.sSourceType = "ORACLE" Then
            nCountSuccess = PerformOLEDBQuery(myExternalDB, sQuery, sJFL)
        ElseIf myExternalDB.sSourceType = "SQLITE" Then
            nCountSuccess = PerformOLEDBQuery(myExternalDB, sQuery, sJFL)

        End If

        Dim sComboFunction As String = pelritoUtils.GetDataSourceExtentedSetting(myExternalDB.sClass, "CALCULATIONFIELD")
        If Not sComboFunction = "" And Not sJFL = "" Then InsertComboFieldIntoData(sJFL, sComboFunction)


        Return nCountSuccess
    End Function

    Private Function GenericPerformQueryWithResults(myExternalDB As pelritoExternalDataSourceDefinition, sQuery As String) As String
        Dim sOut As String = ""
        ' Other source types return "".
        If myExternalDB.sSourceType = "ACCESS" Or myExternalDB.sSourceType = "SQL" Or myExternalDB.sSourceType = "ORACLE" Or myExternalDB.sSourceType = "SQLITE" Then
            sOut = PerformOLEDBQueryWithResults(myExternalDB, sQuery)
        End If
        Return sOut
    End Function

    ''' <summary>
    ''' Holds the screen rectangle set by SetScreenParameters; it starts at zeros.
    ''' ReplaceStandardFields puts its corners into the &lt;lx&gt;, &lt;ly&gt;, &lt;ux&gt; and
    ''' &lt;uy&gt; tokens with one decimal place.
    ''' </summary>
    Dim _rectScreen As New dRECT3d(New dPT3d(0, 0, 0), New dPT3d(0, 0, 0))
    Private Function ReplaceStandardFields(sExpandedQuery As String) As String

        sExpandedQuery = sExpandedQuery.Replace("<lx>", _rectScreen.pLL.X.ToString("0.0"))
        sExpandedQuery = sExpandedQuery.Replace("<ly>", _rectScreen.pLL.Y.ToString("0.0"))
        sExpandedQuery = sExpandedQuery.Replace("<ux>", _rectScreen.pUR.X.ToString("0.0"))
        sExpandedQuery = sExpandedQuery.Replace("<uy>", _rectScreen.pUR.Y.ToString("0.0"))

        Return sExpandedQuery
    End Function

    ''' <summary>
    ''' Wraps the text in single quotes and doubles any embedded single quote, so it's becomes
    ''' 'it''s'. Unqualified calls in this class use this version.
    ''' </summary>
    Private Function sqlTextDelim(sText As String) As String
        Return "'" & sText.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Runs only when VALIDATEFOIDFIELD is set. The null count is read after ":" in the result.
    ''' Every null FOID is set to the config value, inserted into the SQL as written without
    ''' quoting.
    ''' </summary>
    Private Sub ValidateFOIDs(sSourceName As String, sSourceTable As String, sFOIDField As String)
        Dim sReplaceChar As String = pelritoUtils.GetConfigSetting("VALIDATEFOIDFIELD")
        If sReplaceChar = "" Then Exit Sub

        'Look for NULL Rows
        Dim sSQLnulls As String = "SELECT Count(*) FROM " & sSourceTable & " WHERE " & sFOIDField & " IS NULL"
        Dim sResults As String = SimpleQueryWithResults(sSourceName, sSQLnulls)
        Dim nNUlls As Integer = pelritoUtils.getCSVFieldI(1, sResults, ":")
        If nNUlls > 0 Then
            Dim sReplaceNullsWith_ As String = "UPDATE " & sSourceTable & " SET " & sFOIDField & "=" & sReplaceChar & " WHERE " & sFOIDField & " IS NULL"
            SimpleQueryWithResults(sSourceName, sReplaceNullsWith_)
        End If
    End Sub

    ''' <summary>
    ''' Returns -1 when the query or its data source is missing. &lt;FORMFIELDS&gt; becomes
    ''' "foid,geometry,*" and &lt;DATASOURCE&gt; becomes the table. The screen tokens are filled,
    ''' null FOIDs are repaired, and only then does the query run.
    ''' </summary>
    Public Function PerformQuery(sName As String, sParams As List(Of String), sJFL As String) As Integer
        Dim thisQuery As pelritoExternalDataSourceQueries = LoadIndividualQuery(sName)
        If thisQuery Is Nothing Then
            pelritoUtils.logtofile("QueryName Not Found:" & sName)
            Return -1
        End If
        If thisQuery.sDataSource = "" Then
            MsgBox("No DataSource in Query")
            Return -1
        End If

        Dim thisExt As pelritoExternalDataSourceDefinition = LoadIndividualDataSource(thisQuery.sDataSource)
        If thisExt Is Nothing Then
            MsgBox("No Such DataSource:" & thisQuery.sDataSource)
            Return -1
        End If

        Dim sExpandedQuery As String = thisQuery.sQuery
        'Replace Standard Fields
        Dim sFinalfields As String = thisExt.sSourceFOID & "," & thisExt.sSourceGeometry & ",*"
        sExpandedQuery = sExpandedQuery.Replace("<FORMFIELDS>", sFinalfields)
        sExpandedQuery = sExpandedQuery.Replace("<DATASOURCE>", thisExt.sSourceTable)

        If sParams.Count > 0 Then
            ' A query that has WHERE and angle-bracket tokens takes its parameters by name, e.g.
            ' "<Type>" replaced with X for the parameter "Type:X".
            If sExpandedQuery.ToUpper.Contains("WHERE") And sExpandedQuery.Contains("<") And sExpandedQuery.Contains(">") Then
                For Each sParam In sParams
                    sExpandedQuery = sExpandedQuery.Replace("<" & pelritoUtils.getCSVField(0, sParam, ":") & ">", pelritoUtils.getCSVField(1, sParam, ":"))
                Next
            Else
                ' Otherwise a clause is appended, starting with AND when the query already has a
                ' WHERE and with WHERE when it has none. Parameters are joined with AND.
                Dim sFirstClause As String = ""
                If sExpandedQuery.ToUpper.Contains("WHERE") Then
                    sFirstClause = " AND "
                Else
                    sFirstClause = " WHERE "
                End If

                Dim nNum As Integer = 0
                For Each sParam In sParams
                    Dim sval As String = pelritoUtils.getCSVField(1, sParam, ":")
                    ' A value starting with ">" or "<" holds "op value": "Count:> 5" gives
                    ' Count>'5'.
                    If sval.StartsWith(">") Or sval.StartsWith("<") Then
                        sFirstClause = sFirstClause & pelritoUtils.getCSVField(0, sParam, ":") & pelritoUtils.getCSVField(0, sval, " ") & sqlTextDelim(pelritoUtils.getCSVField(1, sval, " "))
                    ElseIf sval.Contains("%") Then
                        sFirstClause = sFirstClause & pelritoUtils.getCSVField(0, sParam, ":") & " ILIKE " & sqlTextDelim(pelritoUtils.getCSVField(1, sParam, ":"))
                    Else
                        sFirstClause = sFirstClause & pelritoUtils.getCSVField(0, sParam, ":") & "=" & sqlTextDelim(pelritoUtils.getCSVField(1, sParam, ":"))
                    End If
                    If nNum < sParams.Count - 1 Then sFirstClause = sFirstClause & " AND "
                    nNum += 1
                Next

                sExpandedQuery = sExpandedQuery & sFirstClause
                ' The same clause also goes before each " UNION ", so "SELECT * FROM A UNION
                ' SELECT * FROM B" with Type:X filters both halves.
                If sExpandedQuery.Contains("UNION") Then sExpandedQuery = sExpandedQuery.Replace(" UNION ", sFirstClause & " UNION ")
            End If
        End If

        ' Every " WHERE " becomes " AND ", then " PORTALFILTER " becomes " WHERE ". For example,
        ' "SELECT * FROM T PORTALFILTER x=1 WHERE Type='X'" becomes "SELECT * FROM T WHERE x=1 AND
        ' Type='X'".
        If sExpandedQuery.Contains("PORTALFILTER") Then
            sExpandedQuery = sExpandedQuery.Replace(" WHERE ", " AND ")
            sExpandedQuery = sExpandedQuery.Replace(" PORTALFILTER ", " WHERE ")
        End If

        ' Only <lx> is tested, but when it is present all four screen tokens are replaced.
        If sExpandedQuery.Contains("<lx>") Then
            sExpandedQuery = ReplaceStandardFields(sExpandedQuery)
        End If

        ValidateFOIDs(thisExt.sClass, thisExt.sSourceTable, thisExt.sSourceFOID)

        Return GenericPerformSourceQuery(thisExt, sExpandedQuery, sJFL)

    End Function

    ''' <summary>
    ''' Runs the SQL as given, without PerformQuery's placeholder expansion or FOID repair.
    ''' </summary>
    Public Function PerformQueryOnDataSource(sDataSource As String, sSQL As String, sJFL As String) As Integer
        Dim thisExt As pelritoExternalDataSourceDefinition = LoadIndividualDataSource(sDataSource)
        Return GenericPerformSourceQuery(thisExt, sSQL, sJFL)
    End Function

    ''' <summary>
    ''' Counts the table's rows as the test and returns that count. Any exception, including the one
    ''' raised when the name is not a defined source, gives -1 with its message in sErrorMsg.
    ''' </summary>
    Public Function PerformConnectionTest(sSourceName As String, ByRef sErrorMsg As String) As Integer
        Try
            Dim thisExt As pelritoExternalDataSourceDefinition = LoadIndividualDataSource(sSourceName)
            Dim sSQL As String = "SELECT count(*) from " & thisExt.sSourceTable
            Return GenericPerformSourceQuery(thisExt, sSQL, "")
        Catch ex As Exception
            sErrorMsg = ex.Message
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the whole of K-Sources.TXT in the layout CompileListofCommitableFeatures reads: one
    ''' KEY:"value" per line, flags as "1" or "0", and each record closed by "}," and a blank line.
    ''' </summary>
    Private Function SaveAllSources(sListOfSources As List(Of pelritoExternalDataSourceDefinition)) As Boolean
        Dim sFilePath As String = pelritoUtils.GetMyDaldarixDesktopDataFolder & "\K-Sources.TXT"
        Dim sAll As String = ""

        For Each src In sListOfSources
            Dim sCLASS As String = "{" & Environment.NewLine
            sCLASS = sCLASS & "CLASS:" & """" & src.sClass & """" & "," & Environment.NewLine
            sCLASS = sCLASS & "SOURCETYPE:" & """" & src.sSourceType & """" & "," & Environment.NewLine
            sCLASS = sCLASS & "SOURCEFILE:" & """" & src.sSourceFile & """" & "," & Environment.NewLine
            sCLASS = sCLASS & "SOURCETABLE:" & """" & src.sSourceTable & """" & "," & Environment.NewLine
            sCLASS = sCLASS & "SOURCEFOID:" & """" & src.sSourceFOID & """" & "," & Environment.NewLine
            sCLASS = sCLASS & "SOURCEGEOMETRY:" & """" & src.sSourceGeometry & """" & "," & Environment.NewLine
            sCLASS = sCLASS & "SOURCEHISTORY:" & """" & src.sHistoryFields & """" & "," & Environment.NewLine
            sCLASS = sCLASS & "SOURCEINSPECTION:" & """" & src.sLatestInspectionDetails & """" & "," & Environment.NewLine
            sCLASS += "SOURCEAUTOPUBLISH:" & """" & IIf(src.bAutoPublish, "1", "0") & """" & "," & Environment.NewLine
            sCLASS += "SOURCEISAUTOQUERY:" & """" & IIf(src.bIsAutoQuery, "1", "0") & """" & "," & Environment.NewLine
            sCLASS = sCLASS & "SOURCEINSERT:" & """" & src.sSourceINSERT & """" & "," & Environment.NewLine
            sCLASS += "IS3D:" & """" & IIf(src.bIs3d, "1", "0") & """" & "," & Environment.NewLine
            sCLASS = sCLASS & "}," & Environment.NewLine & Environment.NewLine
            sAll = sAll & sCLASS
        Next

        pelritoUtils.WriteCompleteFile(sFilePath, sAll)
        Return True

    End Function


    ''' <summary>
    ''' Updates every entry whose class matches exactly, or appends a new entry when none does, then
    ''' rewrites the file from the full list.
    ''' </summary>
    Public Function SaveConnectionDetails(sClass As String, sType As String, sFile As String, sTable As String, sFoidField As String, sGeomFields As String, sHistoryFields As String, sLatestInspectionDetails As String, bAutoPublish As Boolean, bIsAutoQuery As Boolean, sINSERTSyntax As String, b3D As Boolean) As Boolean
        Dim bClassFound As Boolean = False
        Dim sources As List(Of pelritoExternalDataSourceDefinition) = CompileListofCommitableFeatures()
        For Each src In sources
            If src.sClass = sClass Then
                src.sSourceType = sType
                src.sSourceFile = sFile
                src.sSourceTable = sTable
                src.sSourceFOID = sFoidField
                src.sSourceGeometry = sGeomFields
                src.sHistoryFields = sHistoryFields
                src.sLatestInspectionDetails = sLatestInspectionDetails
                src.bAutoPublish = bAutoPublish
                src.bIsAutoQuery = bIsAutoQuery
                src.sSourceINSERT = sINSERTSyntax
                src.bIs3d = b3D
                bClassFound = True
            End If
        Next

        If Not bClassFound Then
            Dim eDef As New pelritoExternalDataSourceDefinition(sClass)
            eDef.sSourceType = sType
            eDef.sSourceFile = sFile
            eDef.sSourceTable = sTable
            eDef.sSourceFOID = sFoidField
            eDef.sSourceGeometry = sGeomFields
            eDef.sHistoryFields = sHistoryFields
            eDef.sSourceINSERT = sINSERTSyntax
            eDef.sLatestInspectionDetails = sLatestInspectionDetails
            eDef.bAutoPublish = bAutoPublish
            eDef.bIsAutoQuery = bIsAutoQuery
            eDef.bIs3d = b3D
            sources.Add(eDef)
        End If

        If Not SaveAllSources(sources) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' &lt;TABLE&gt; and &lt;DATASOURCE&gt; both become the source table, and &lt;FOIDFIELD&gt;
    ''' becomes its FOID column. An unknown source returns "" without running anything.
    ''' </summary>
    Public Function SimpleQueryWithResults(sSourceName As String, sSQL As String) As String
        Dim thisExt As pelritoExternalDataSourceDefinition = LoadIndividualDataSource(sSourceName)
        If thisExt Is Nothing Then Return ""
        sSQL = sSQL.Replace("<TABLE>", thisExt.sSourceTable)
        sSQL = sSQL.Replace("<DATASOURCE>", thisExt.sSourceTable)
        sSQL = sSQL.Replace("<FOIDFIELD>", thisExt.sSourceFOID)
        Return GenericPerformQueryWithResults(thisExt, sSQL)
    End Function

    ''' <summary>
    ''' The rectangle persists across queries until the next call.
    ''' </summary>
    Public Sub SetScreenParameters(lx As Double, ly As Double, ux As Double, uy As Double)
        _rectScreen.pLL.X = lx
        _rectScreen.pLL.Y = ly
        _rectScreen.pUR.X = ux
        _rectScreen.pUR.Y = uy
    End Sub

    ''' <summary>
    ''' True once any row commit has failed since the form was created.
    ''' </summary>
    Public Function AnyErrors() As Boolean
        Return _bSomeErrors
    End Function

    ''' <summary>
    ''' Enabling the timer starts the automatic single pass over the watch folder.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtFolder.Text = GetMyDaldarixFolder()
        Timer1.Enabled = True
        lblStatus.Text = "Starting..."
    End Sub

    ''' <summary>
    ''' Nothing happens when the watch folder is missing. The SRID setting is used only when it
    ''' contains "-", and the other switches can only move away from their defaults. Files are
    ''' committed in the order GetFiles returns them.
    ''' </summary>
    Private Sub PushWholeFolder(sRootFolder As String)
        Dim sWatchPath As String = sRootFolder & "\TransferQueue\inboxExternal"
        If Not System.IO.Directory.Exists(sWatchPath) Then Exit Sub

        Dim sSN As String = pelritoUtils.GetConfigSetting("SRID")
        If sSN.Contains("-") Then
            _sSRIDZone = pelritoUtils.getCSVField(1, sSN, "-").Trim
        End If

        If pelritoUtils.GetConfigSetting("COMMITONLYEDITS") = "0" Then
            _bCommitOnlyEdits = False
        End If

        If pelritoUtils.GetConfigSetting("SKIPREADONLYFIELDS") = "1" Then
            _bSkipReadOnlyFields = True
        End If

        If pelritoUtils.GetConfigSetting("FULLCOMMITLOGGING") = "1" Then
            _bFullLogging = True
        End If


        Dim ssJFLS() As String
        ssJFLS = System.IO.Directory.GetFiles(sWatchPath, "*.JFL")

        For Each sJFL In ssJFLS
            CommitMixedJFL(sJFL)
        Next

    End Sub

    ''' <summary>
    ''' Runs the same pass by hand for the folder in the text box.
    ''' </summary>
    Private Sub btnGo_Click(sender As Object, e As EventArgs) Handles btnGo.Click
        PushWholeFolder(txtFolder.Text)
    End Sub

    ''' <summary>
    ''' The timer is disabled first so the long pass cannot start again. The form closes after one
    ''' pass, so each launch handles the queue once.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Timer1.Enabled = False
        'Do all outstanding Schedules just once
        PushWholeFolder(txtFolder.Text)
        Close()
    End Sub
End Class
