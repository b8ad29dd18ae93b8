Imports System.IO
Imports fenveNia.GPS
Imports System.Xml
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports Ionic.Zip
Imports System.Data.OleDb
Imports pelrito.kmtgeom
Imports pelritoJFLtoICEndDocx
Imports Rebex.Net
Imports Newtonsoft.Json
Imports pelrito.pelritoPostGIS

Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form

    '-------------------------------------------------------------------------------------------------
    Private Function ConvertXMLToJFL(ByVal sXML As String, ByRef sJFL As String, ByRef sExtra As String)
        'Is it Landxml or Taurus3DPoints
        Dim cXMLtoJFL As New JFLtoXML
        ' Any path containing ".shp." in any letter case returns False before conversion, so a
        ' name such as roads.shp.xml writes nothing to sJFL.
        If sXML.ToLower.Contains(".shp.") Then Return False
        Dim bResult As Boolean = False
        ' Only an exact "LANDXML" result from DecideXMLFormat takes the LandXML route; every other
        ' result, including an unrecognised one, goes to the generic converter.
        Dim sXMLFormat As String = DecideXMLFormat(sXML)
        If sXMLFormat = "LANDXML" Then
            bResult = cXMLtoJFL.ConvertLandXMLtoJFL(sXML, sJFL, "", sExtra)
        Else
            ' The measurement type must be set on the converter before ConvertXMLtoJFL runs,
            ' because it is applied to this converter instance only.
            cXMLtoJFL.SetConversionSetting("JobMeasurementType", _sExtraTaurusMeasurmentType)
            bResult = cXMLtoJFL.ConvertXMLtoJFL(sXML, sJFL, "", sExtra)
        End If
        ' The function has no declared return type, so it returns Object. ConvertZIPToJFL and
        ' ConvertAnyFileToJFL ignore this value; ConvertAnyFileToJFL checks whether sJFL exists
        ' instead.
        Return bResult

    End Function
    '---------------------------------------------------------------------------
    Private Function isJPGPortrait(sJPG As String) As Boolean
        Dim bResult As Boolean = False
        ' A missing file is reported as landscape (False) rather than raising an error.
        If Not System.IO.File.Exists(sJPG) Then Return False
        Dim myimage As Bitmap = pelritoUtils.LoadImageFromFileNoLocking(sJPG)
        ' Only a strictly taller image counts as portrait: 3000x4000 gives True, while a square
        ' 4000x4000 gives False.
        If myimage.Height > myimage.Width Then bResult = True
        ' The bitmap is disposed as soon as its size has been read.
        myimage.Dispose()
        myimage = Nothing
        Return bResult
    End Function
    '-------------------------------------------------------------------------------------------------
    Private Function ConvertJPGToJPGINX(sJPG As String, sJFL As String, sextra As String) As Boolean
        'Called [photoname]_REF.JPG
        Dim sJobID As String = Path.GetFileNameWithoutExtension(sJFL)
        ' Index.INX is always written beside the photo, replacing any earlier index in that
        ' folder, and holds one line naming this photo.
        Dim sINX As String = Path.GetDirectoryName(sJPG) & "\Index.INX"
        ' The landscape and portrait lines differ only in their second and third numbers. The file
        ' name comes first, without its folder.
        Dim sINX_Layout As String = Path.GetFileName(sJPG) & ",740000,700046.78,740066.22,700000" & Environment.NewLine
        Dim bIsPortrait As Boolean = isJPGPortrait(sJPG)
        If bIsPortrait Then
            sINX_Layout = Path.GetFileName(sJPG) & ",740000,700066.22,740046.78,700000" & Environment.NewLine
        End If

        pelritoUtils.WriteCompleteFile(sINX, sINX_Layout)
        ' The archive name repeats the job ID: sJFL "C:\Jobs\J42.JFL" gives "C:\Jobs\J42-J42.ZIP".
        ' ChangeExtension leaves it as it is, because it already ends in .ZIP.
        Dim sZIP As String = Path.GetDirectoryName(sJFL) & "\" & sJobID & "-" & sJobID & ".ZIP"
        sZIP = Path.ChangeExtension(sZIP, ".ZIP")
        ' An earlier archive is deleted first, so the saved archive holds only the photo and the
        ' index.
        pelritoUtils.DeleteFile(sZIP)
        Dim zipper As New Ionic.Zip.ZipFile(sZIP)
        ' An empty directory path puts both entries at the archive root.
        zipper.AddFile(sJPG, "")
        zipper.AddFile(sINX, "")
        zipper.Save()
        zipper = Nothing

        ' The header is built with only the job ID; the other two arguments are empty.
        Dim sJOBtext As String = mkJobHeader(sJobID, "", "")
        Dim sJop As String = "{"
        sJop += pelritoUtils.mkJSONpair("_CLASS", "JobStatus") & ","
        sJop += pelritoUtils.mkJSONpair("_GEOM", "POINT(740000 700000)") & ","
        ' The FOID is the job ID plus the current date in yyyyMMdd form, so two conversions of the
        ' same job on the same day produce the same FOID.
        sJop += pelritoUtils.mkJSONpair("_FOID", sJobID & "-" & DateTime.Now.ToString("yyyyMMdd")) & ","
        sJop += pelritoUtils.mkJSONpair("_STYLE", "Blue,4") & ","
        sJop += pelritoUtils.mkJSONpair("TaskStatus", "Assigned") & ","
        ' Every pair is followed by a comma, and the record line ends in "},".
        sJop += "},"

        ' The StreamWriter replaces any existing sJFL. The result is always two lines, the header
        ' and then the JobStatus record, and the function always returns True.
        Dim swJFL As New System.IO.StreamWriter(sJFL)
        swJFL.WriteLine(sJOBtext)
        swJFL.WriteLine(sJop)
        swJFL.Close()

        Return True
    End Function
    '----------------------------------
    Private Sub ConvertZIPToJFL(ByVal sZIP As String, ByVal sNewJFL As String, ByRef sextra As String, ByVal sCompany As String)
        Dim sSubFolder As String = Path.GetDirectoryName(sZIP) & "\" & Path.GetFileNameWithoutExtension(sZIP)
        pelritoUtils.DeleteFile(sNewJFL)
        ' CreateDirectory does nothing if the folder already exists, so files left from an earlier
        ' extraction are scanned again with the new ones.
        System.IO.Directory.CreateDirectory(sSubFolder)
        UnZipFolder(sZIP, sSubFolder)

        'JFLS (From zip file): Convert any SHP, Dxf and XML to JFL
        Dim files As String() = System.IO.Directory.GetFiles(sSubFolder, "*.*")
        For Each f In files
            If Path.GetExtension(f).ToUpper = ".SHP" Then
                Dim sJFL As String = Path.ChangeExtension(f, ".JFL")
                ConvertSHPToJFL(f, sJFL)
            End If
            If Path.GetExtension(f).ToUpper = ".MID" Then
                Dim sJFL As String = Path.ChangeExtension(f, ".JFL")
                ConvertMIDToJFL(f, sJFL)
            End If
            'KMTv7.2-222. Detect XML that contains the _measurement data for my own shapes. It should have a differnt XML extension
            If Path.GetExtension(f).ToUpper = ".XML" And Not File.Exists(Path.ChangeExtension(f, ".shp")) Then
                Dim sJFL As String = Path.ChangeExtension(f, ".JFL")
                ConvertXMLToJFL(f, sJFL, sextra)
            End If
            ' PDFs are not converted; they are handed to MoveToSubFolder with the archive's base
            ' name.
            If Path.GetExtension(f).ToUpper = ".PDF" Then
                MoveToSubFolder(f, Path.GetFileNameWithoutExtension(sZIP))
            End If
            If Path.GetExtension(f).ToUpper = ".XLSX" Then
                ConvertXLSToJFL(f, Path.ChangeExtension(f, ".JFL"), sCompany)
            End If
        Next

        ' The second pass takes every .JFL now in the folder, including any shipped inside the
        ' archive or left from earlier runs. It concatenates them, in GetFiles order, into
        ' sNewJFL.
        Dim JFLs As String() = System.IO.Directory.GetFiles(sSubFolder, "*.JFL")
        Dim sw As New System.IO.StreamWriter(sNewJFL)
        For Each f In JFLs
            ' Files of 32 bytes or fewer are skipped as empty. Each kept file is copied whole, so
            ' no per-file header is stripped.
            If (pelritoUtils.GetFileLength(f) > 32) Then 'sometimes the file is created but is empty.
                Dim JFLcontents As String() = System.IO.File.ReadAllLines(f)
                For Each sLine In JFLcontents
                    sw.WriteLine(sLine)
                Next
            End If
        Next
        sw.Close()
    End Sub
    '-----------------------------
    Private Function CopyAnyLibraryPDFsToTransferFolder(sUploadFolder As String, sJFL As String)
        Dim sJobsfolder As String = Path.GetDirectoryName(sJFL)
        Dim sJobID As String = Path.GetFileNameWithoutExtension(sJFL)
        ' The LIBRARY*.PDF pattern is matched against file names in the upload folder only.
        Dim LibraryPDFs As String() = System.IO.Directory.GetFiles(sUploadFolder, "LIBRARY*.PDF")
        For Each l In LibraryPDFs
            Dim sLibrary As String = Path.GetFileName(l)
            ' From the underscore-separated library file name, only the part returned by
            ' getCSVRemainingFields(3, …, "_") is kept.
            Dim sFilename As String = pelritoUtils.getCSVRemainingFields(3, sLibrary, "_")
            ' The copy is placed in the jobs folder as "LIBRARY~<jobID>~<kept part>"; for job J42
            ' this is "LIBRARY~J42~" followed by that part. The function returns nothing, and its
            ' caller ignores the result.
            Dim sTransferFolderCopyTo As String = sJobsfolder & "\LIBRARY~" & sJobID & "~" & sFilename
            pelritoUtils.CopyFile(l, sTransferFolderCopyTo)
        Next
    End Function
    '-----------------------------
    Private Sub ConvertTXTtoJobStatusJFL(sTXT As String, sJFL As String, sCompany As String, sXLSname As String)
        Dim cJFLtoASCII As New JFLtoASCII
        ' A fresh JFLtoASCII does all the work; this wrapper only forwards its four arguments.
        cJFLtoASCII.ConvertTXTtoJobStatusJFL(sTXT, sJFL, sCompany, sXLSname)
    End Sub

    '-----------------------------
    Private Sub ConvertTXTtoCHMJobStatusJFL(sTXT As String, sJFL As String, sCompany As String, sXLSname As String)
        Dim cJFLtoASCII As New JFLtoASCII
        cJFLtoASCII.ConvertTXTtoCHMJobStatusJFL(sTXT, sJFL, sCompany, sXLSname)
    End Sub

    '-----------------------------
    Private Sub ConvertXLSToJFL(sXLSX As String, sJFL As String, sCompany As String)
        ' Sheets are read as .TXT files from a CSVs folder beside the workbook, after
        ' ConvertXLSToCSVs has run. Stale TXTs are deleted first so that only this workbook's
        ' sheets are read.
        Dim sXLSsubFolder As String = Path.GetDirectoryName(sXLSX) & "\CSVs"
        pelritoUtils.DeleteFiles(sXLSsubFolder, "*.TXT")
        ' The workbook's base name is passed to both sheet converters as sXLSname.
        Dim sJSFXLSprefix As String = Path.GetFileNameWithoutExtension(sXLSX)

        ConvertXLSToCSVs(sXLSX)

        Dim CSVs As String() = System.IO.Directory.GetFiles(sXLSsubFolder, "*.TXT")
        For Each f In CSVs
            ' Sheet files are matched by exact name in any case. "Request Sheet.txt" and "CHM
            ' Instruction Sheet.txt" each write straight to sJFL through their own converter.
            If Path.GetFileName(f).ToLower = "request sheet.txt" Then
                ConvertTXTtoJobStatusJFL(f, sJFL, sCompany, sJSFXLSprefix)
            ElseIf Path.GetFileName(f).ToLower = "chm instruction sheet.txt" Then
                ConvertTXTtoCHMJobStatusJFL(f, sJFL, sCompany, sJSFXLSprefix)
            Else
                'KMTv7.7-178. CSV functionality restored as requested.
                ' Each sheet becomes its own job beside its CSV; its records are added to the workbook's job.
                Dim sSheetJFL As String = Path.ChangeExtension(f, ".JFL")
                ' Every other sheet becomes its own JFL. When that conversion succeeds, its lines
                ' are appended to sJFL, dropping its first line if sJFL already exists. For
                ' example, with sheets A then B and no sJFL yet, all of A is appended, then B
                ' without its first line.
                If ConvertCSVToJFL(f, sSheetJFL, sCompany) Then File.AppendAllLines(sJFL, File.ReadAllLines(sSheetJFL).Skip(If(File.Exists(sJFL), 1, 0)))
            End If
        Next
    End Sub

    '----------------------------------
    'https://www.sitepoint.com/vb-net-web-form-file-upload-process/
    Private Function ConvertAnyFileToJFL(sCompany As String, sFile As String, ByRef sJFL As String, ByRef sextra As String) As Boolean
        ' The remap is tried only for a JPG path that does not exist.
        If Not (System.IO.File.Exists(sFile)) And (Path.GetExtension(sFile).ToUpper = ".JPG") Then

            'KMTv7.0-56. Remap jpg from dragdrop folder to Individual folder.
            Dim iJPGpos As Integer = sFile.IndexOf("dragdrop")
            ' "dragdrop" has 8 characters, so +9 also skips the separator after it:
            ' "…\dragdrop\site\p1.jpg" becomes "<config>\<company>\K-Uploads\site\p1.jpg". IndexOf
            ' is case-sensitive here, and a match at position 0 is not remapped.
            If iJPGpos > 0 Then
                sFile = _sPortalConfigFolder & "\" & sCompany & "\K-Uploads\" & sFile.Substring(iJPGpos + 9)
            End If
            'END OF KMTv7.0-56
        End If

        ' If the file is still missing after any remap, the function returns False before any
        ' setting is changed.
        If Not (System.IO.File.Exists(sFile)) Then Return False
        'Read various convertion settings from Company Kcontrol into Job/desktop directory KControl.
        Dim sGPSCOORDSYS As String = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "GPSCOORDSYS")
        ' GPSCOORDSYS is written only when the company value is non-empty, so an earlier value
        ' survives. The three settings below are written even when empty, which clears their
        ' earlier values.
        If sGPSCOORDSYS <> "" Then pelritoUtils.SetConfigSetting("GPSCOORDSYS", sGPSCOORDSYS)
        Dim sIMPORTCSVFEATURE As String = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "IMPORTCSVFEATURE")
        pelritoUtils.SetConfigSetting("IMPORTCSVFEATURE", sIMPORTCSVFEATURE)

        'KMTv7.1-241. Move following setting to ConvertAnyFileToJFL so that is available for Shapes and maybe others.
        Dim sIMPORTCSVFOIDFIELD As String = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "IMPORTCSVFOIDFIELD")
        pelritoUtils.SetConfigSetting("IMPORTCSVFOIDFIELD", sIMPORTCSVFOIDFIELD)
        Dim sSHPFEATUREFIELD As String = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "SHPFEATUREFIELD")
        pelritoUtils.SetConfigSetting("SHPFEATUREFIELD", sSHPFEATUREFIELD)

        Dim sFormsFolder As String = pelritoUtils.GetMyMasterConsoleRootFolder(sCompany) & "\Forms"
        pelritoUtils.SetConfigSetting("DESKTOPFORMSFOLDER", sFormsFolder)

        'V7.0.6. Set Parameter for SHPtolatLNG in RalmeTo
        Dim iNorthEasting As Integer = 0
        ' MAINTAINSHPLATLNG becomes "1" only when USENORTHEASTING is "false" in any case; an empty
        ' or any other value gives "0".
        If pelritoUtils.GetConfigSettingMasterConsole(sCompany, "USENORTHEASTING").ToLower = "false" Then iNorthEasting = 1
        pelritoUtils.SetConfigSetting("MAINTAINSHPLATLNG", iNorthEasting.ToString)

        'Write to joblist
        Select Case Path.GetExtension(sFile).ToUpper
            ' Unlisted extensions write nothing here, and success is judged only by whether sJFL
            ' exists after the Select.
            Case ".ZIP"
                ConvertZIPToJFL(sFile, sJFL, sextra, sCompany)
            Case ".CSV"
                ConvertCSVToJFL(sFile, sJFL, sCompany)
            Case ".DXF"
                ConvertDXFToJFL(sFile, sJFL)
            Case ".XML"
                ConvertXMLToJFL(sFile, sJFL, sextra)
            Case ".JPG"
                ConvertJPGToJPGINX(sFile, sJFL, sextra)
            Case ".JFL" 'PELRITO7-141. Allow JFL upload.
                ' An uploaded JFL is copied unchanged.
                pelritoUtils.CopyFile(sFile, sJFL)
            Case ".XLSX"
                ConvertXLSToJFL(sFile, sJFL, sCompany)
            Case Else
        End Select

        If Not File.Exists(sJFL) Then Return False
        ' Library PDFs are looked for in the folder of the resolved source file, which is the
        ' K-Uploads path if a remap happened.
        Dim sJFLPath As String = Path.GetDirectoryName(sFile)
        CopyAnyLibraryPDFsToTransferFolder(sJFLPath, sJFL)
        Return True
    End Function
    '------------------------------------------------------------------------------------------------
    Private Function PerformUploadAssignment(ByRef sJFL As String, sCompany As String, sFieldUser As String, sUpload As String, sProject As String, ByRef sSProgrameSet As String, ByRef sExtraInfo As String) As Boolean
        ' The upload path contains "dragdrop", which lets the JPG remap in ConvertAnyFileToJFL
        ' apply.
        Dim sJobsfolder As String = pelritoUtils.GetMyDaldarixFolder & "\..\dragdrop\" & sUpload
        Dim bResult As Boolean = ConvertAnyFileToJFL(sCompany, sJobsfolder, sJFL, sExtraInfo)
        If bResult = False Then Return False
        ' The whole file is read before the StreamWriter opens it, because opening it truncates
        ' the file.
        Dim JFLcontents As String() = System.IO.File.ReadAllLines(sJFL)
        Dim swJFL As New System.IO.StreamWriter(sJFL)
        ' A new header carrying the user, company, project and programme set goes first.
        Dim sJOBtext As String = mkJobHeader(Path.GetFileNameWithoutExtension(sJFL), sFieldUser, sCompany, sProject, sSProgrameSet)
        swJFL.WriteLine(sJOBtext)
        For Each sLine In JFLcontents
            ' Any line without a _CLASS field is dropped, so only records follow the new header.
            If pelritoUtils.ExtractJSONfield("_CLASS", sLine) <> "" Then swJFL.WriteLine(sLine)
        Next
        swJFL.Close()
        Return True
    End Function
    '------------------------------------------------------------------------------------------------
    Private Function CreateLocationAssignment(sJFL As String, sCompany As String, sFieldUser As String, sLocation As String) As Boolean
        ' Any existing sJFL is overwritten with just a header line, and the function always
        ' returns True.
        Dim swJFL As New System.IO.StreamWriter(sJFL)
        Dim sJOBtext As String = mkJobHeader(Path.GetFileNameWithoutExtension(sJFL), sFieldUser, sCompany)
        swJFL.WriteLine(sJOBtext)
        swJFL.Close()
        Return True
    End Function
    '------------------------------------------------------------------------------------------------
    Private Function PerformDBGeomteryAssignment(sRoot As String, sCompany As String, sFeatclass As String, sJFL As String, sFilter As String,
                                sFieldUser As String, sEmail As String, sSMS As String, sEXTRA As String, sProject As String, sSProgrameSet As String, sAlignmentSelectionFilter As String) As Boolean

        Dim sConfigFile As String = sRoot & "\KportalHostedPostGIS.postgisconnection"
        Dim sTablename As String = "kglobal.tblasset"
        Dim sSQL As String = ""
        ' With ASSIGNNORTHEASTING "true" and SRID set, for example 27700, this becomes
        ' "ST_AsText(ST_Transform(a.geom,27700))". The comparison is case-sensitive, unlike the
        ' USENORTHEASTING check.
        Dim sGeomField As String = "ST_AsText(a.geom)"
        Dim bExportingRAY As Boolean = False
        If pelritoUtils.GetConfigSettingMasterConsole(sCompany, "ASSIGNNORTHEASTING") = "true" Then
            Dim sSRID As String = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "SRID")
            If sSRID <> "" Then
                sGeomField = "ST_AsText(ST_Transform(a.geom," & sSRID & "))"
            End If
        End If
        If pelritoUtils.GetConfigSettingMasterConsole(sCompany, "EXPORTINGRAY") = "true" Then bExportingRAY = True

        'Select lines instead of select areas
        'ALIGNMENT:<route name field> or BOUNDARY:<boundary name field>
        Dim sRouteNameField As String = ""
        Dim sBoundaryNameField As String = ""
        Dim sBoundaryNameFieldValue As String = ""

        ' The selection filter must start with ALIGNMENT or BOUNDARY; otherwise the function
        ' returns False before any query. The field name is the part after the colon, so
        ' "ALIGNMENT:RouteName" gives "RouteName".
        If sAlignmentSelectionFilter.StartsWith("ALIGNMENT") Then
            sRouteNameField = pelritoUtils.getCSVField(1, sAlignmentSelectionFilter, ":")
        ElseIf sAlignmentSelectionFilter.StartsWith("BOUNDARY") Then
            sBoundaryNameField = pelritoUtils.getCSVField(1, sAlignmentSelectionFilter, ":")
            ' The boundary value comes from the second colon field of sFilter; "Area:North" gives
            ' "North".
            sBoundaryNameFieldValue = pelritoUtils.getCSVField(1, sFilter, ":") 'e.g. Tree
            ' The boundary query uses no "a" alias, so "ST_AsText(a.geom)" becomes
            ' "ST_AsText(geom)".
            sGeomField = sGeomField.Replace("a.", "")
        Else
            Return False
        End If

        ' "ADHOC|" has 6 characters, and the rest of the filter is used as the complete SQL. The
        ' ALIGNMENT or BOUNDARY check above still applies to it.
        If sFilter.StartsWith("ADHOC|") Then
            'if it is ADHOC then we have both datasource and pre-built sql (filter) already..
            sSQL = sFilter.Substring(6)
        Else
            'if WAYLEAVE then get the ROUTE FEATURE NAME
            Dim sDirectQuerySetting As String = GetDirectQuerySetting(sCompany, sFeatclass, "DATASOURCE")
            ' If the part after the colon is empty, neither branch runs and sSQL stays empty.
            If (sRouteNameField <> "") Then
                ' Each asset of the feature class within 0.0001 SRID units of any company line is
                ' returned with that line's route name. An asset near two lines therefore appears
                ' twice.
                sSQL = "SELECT a.foid,<GEOMFIELD>,a.featclass,a.json,<ROUTENAMEFIELD> FROM "
                sSQL += "(SELECT geom, kglobal.jsonvalue(json,'<ROUTENAMEKEY>') as <ROUTENAMEFIELD>  FROM kglobal.tblasset_line WHERE Company='<COMPANY>') as r "
                sSQL += "JOIN "
                sSQL += "(SELECT * FROM kglobal.tblasset WHERE Company='<COMPANY>' AND featclass='<ASSIGNMENTFEATCLASS>') as a "
                sSQL += "ON ST_DWithin(r.geom, a.geom, 0.0001)"
                sSQL = sSQL.Replace("<GEOMFIELD>", sGeomField)
                ' Values placed inside string literals have their single quotes doubled. The same
                ' field name is used both as the JSON key and, through QuotePgIdentifier, as the
                ' output column name.
                sSQL = sSQL.Replace("<ROUTENAMEKEY>", Replace(sRouteNameField, "'", "''"))
                sSQL = sSQL.Replace("<ROUTENAMEFIELD>", QuotePgIdentifier(sRouteNameField))
                sSQL = sSQL.Replace("<ASSIGNMENTFEATCLASS>", Replace(sFeatclass, "'", "''"))
                sSQL = sSQL.Replace("<COMPANY>", Replace(sCompany, "'", "''"))
            ElseIf (sBoundaryNameField <> "") Then
                ' The boundary name is emitted as a constant column. Only the first matching area
                ' is used, and with no ORDER BY, which area that is when several match is not
                ' fixed.
                sSQL = "SELECT foid,<GEOMFIELD>,featclass,json,'<BOUNDARYNAMEFIELDVALUE>' as <BOUNDARYNAMEFIELD>  FROM "
                sSQL += "kglobal.tblasset WHERE Company='<COMPANY>' AND featclass='<ASSIGNMENTFEATCLASS>' AND "
                sSQL += "ST_Contains( "
                sSQL += "(SELECT geom FROM kglobal.tblAsset_area WHERE company='<COMPANY>' and kglobal.jsonvalue(json,'<BOUNDARYNAMEKEY>')='<BOUNDARYNAMEFIELDVALUE>' limit 1)"
                sSQL += ",geom)"
                sSQL = sSQL.Replace("<GEOMFIELD>", sGeomField)
                sSQL = sSQL.Replace("<BOUNDARYNAMEFIELDVALUE>", Replace(sBoundaryNameFieldValue, "'", "''"))
                sSQL = sSQL.Replace("<BOUNDARYNAMEKEY>", Replace(sBoundaryNameField, "'", "''"))
                sSQL = sSQL.Replace("<BOUNDARYNAMEFIELD>", QuotePgIdentifier(sBoundaryNameField))
                sSQL = sSQL.Replace("<ASSIGNMENTFEATCLASS>", Replace(sFeatclass, "'", "''"))
                sSQL = sSQL.Replace("<COMPANY>", Replace(sCompany, "'", "''"))
            End If
        End If

        Dim PG As New pelrito.clsJFLtoPostGIS
        If bExportingRAY Then PG.SetToGrayExport(True)
        AddProgress("1" & "Table:" & sTablename & "=" & sSQL)
        ' Only a negative result counts as failure; zero rows still go on to FilterJFL.
        Dim iConversionResult As Integer = PG.RebuildJFLfromPostGISDBquery(sConfigFile, sTablename, sFeatclass, sSQL, sJFL)
        If iConversionResult < 0 Then Return False

        ' A filter starting with ADHOC passes an empty filter to FilterJFL, because its SQL
        ' already selected the rows; otherwise sFilter is passed for FilterJFL to apply.
        If sFilter.StartsWith("ADHOC") Then
            'Filter is prebuilt.
            'Apply simple Template overwrite from template JFL
            FilterJFL(sJFL, "", sFieldUser, sCompany, sProject, sSProgrameSet)
        Else
            FilterJFL(sJFL, sFilter, sFieldUser, sCompany, sProject, sSProgrameSet)
        End If
        Return True
    End Function
    '------------------------------------------------------------------------------------------------
    Private Function MergeChildrenintoJobs(sFinalJFL As String, sChildJFL As String) As Boolean
        If Not File.Exists(sFinalJFL) Then Return False
        If Not File.Exists(sChildJFL) Then Return False
        Dim FinalJFLcontents As String() = System.IO.File.ReadAllLines(sFinalJFL)
        ' Every non-empty _FOID in the final file is collected, so a child line with no ParentID
        ' yields "", which never matches.
        Dim allJobids As New List(Of String)
        For Each sLine In FinalJFLcontents
            Dim sJOBid As String = pelritoUtils.ExtractJSONfield("_FOID", sLine)
            If sJOBid <> "" Then
                allJobids.Add(sJOBid)
            End If
        Next
        Dim ChildJFLcontents As String() = System.IO.File.ReadAllLines(sChildJFL)
        For Each sLine In ChildJFLcontents
            Dim sParentFOID As String = pelritoUtils.ExtractJSONfield("ParentID", sLine)
            If allJobids.Contains(sParentFOID) Then
                ' Each matching child line is appended after the existing content, keeping the
                ' child file's order.
                System.IO.File.AppendAllText(sFinalJFL, sLine & Environment.NewLine)
            End If
        Next
        Return True
    End Function
    '------------------------------------------------------------------------------------------------
    Private Function MergeJFLs(sFinalJFL As String, sChildJFL As String) As Boolean
        If Not File.Exists(sFinalJFL) Then Return False
        If Not File.Exists(sChildJFL) Then Return False
        ' The final file is read fully before the StreamWriter truncates it, then rewritten,
        ' followed by every child line including any child header.
        Dim FinalJFLcontents As String() = System.IO.File.ReadAllLines(sFinalJFL)
        Dim swOUT As New StreamWriter(sFinalJFL)
        For Each sLine In FinalJFLcontents
            swOUT.WriteLine(sLine)
        Next

        Dim ChildJFLcontents As String() = System.IO.File.ReadAllLines(sChildJFL)
        For Each sLine In ChildJFLcontents
            swOUT.WriteLine(sLine)
        Next
        swOUT.Close()
        Return True
    End Function
    '------------------------------------------------------------------------------------------------
    Private Function IncludeOpenDefects(sRoot As String, sCompany As String, sFinalJFL As String, sFeatclass As String, sFilterField As String, sFilterValue As String) As Integer
        'Select all Defect records of the feature class, optionally filtered by one field value.

        Dim sConfigFile As String = sRoot & "\KportalHostedPostGIS.postgisconnection"
        Dim sTablename As String = "kglobal.tblasset"
        Dim sSQL As String = ""
        Dim sGeomField As String = "ST_AsText(geom)"

        'Change geom export tp GPS or OSGB36
        'IMPORTXML2TOHOSTEDPOSTGIS commands and Fieldcrew settings Needs to match in order to export the correct coordsys.
        If pelritoUtils.GetConfigSettingMasterConsole(sCompany, "ASSIGNNORTHEASTING") = "true" Then
            Dim sSRID As String = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "SRID")
            If sSRID <> "" Then
                'Transform coordinates from WGS84 to the configured SRID
                sGeomField = "ST_AsText(ST_Transform(geom," & sSRID & "))"
            End If
        End If

        ' All records of the feature class for the company are selected, optionally narrowed by
        ' one JSON field equal to sFilterValue.
        sSQL = "SELECT foid," & sGeomField & ",featclass,json FROM " & sTablename & " WHERE company = '" & Replace(sCompany, "'", "''") & "' AND featclass='" & Replace(sFeatclass, "'", "''") & "'"
        If sFilterField <> "" Then
            sSQL += " AND kglobal.jsonvalue(json,'" & Replace(sFilterField, "'", "''") & "')='" & Replace(sFilterValue, "'", "''") & "'"
        End If
        Dim PG As New pelrito.clsJFLtoPostGIS
        ' The temporary file has a fixed name under sRoot\Temp and is replaced on each call.
        Dim sOpenDefectsJFL As String = sRoot & "\Temp\OpenDefects.JFL"
        Dim iResult As Integer = PG.RebuildJFLfromPostGISDBquery(sConfigFile, sTablename, sFeatclass, sSQL, sOpenDefectsJFL)

        'Merge to current JFL
        If iResult > 0 Then
            ' Children are merged only on a positive result. The result is returned unchanged, so
            ' 0 means nothing was merged and a negative value is passed straight through.
            MergeChildrenintoJobs(sFinalJFL, sOpenDefectsJFL)
        End If

        Return iResult
    End Function
    '-----------------------------------------------------
    Private Function EnsureSingleScheme(sJFL As String) As String
        Dim sScheme As String = ""
        Dim JFLcontents As String() = System.IO.File.ReadAllLines(sJFL)
        For Each sLine In JFLcontents
            Dim sCLASS As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            If sCLASS <> "" Then
                If sCLASS <> "ToDo" Then Return ""
                Dim sJobScheme = pelritoUtils.ExtractJSONfield("Scheme", sLine)
                If sScheme = "" Then sScheme = sJobScheme
                If sScheme <> sJobScheme Then Return ""
            End If
        Next
        Return sScheme
    End Function
    '------------------------------------------------------------------------------------------------
    Private Function IncludeSchemeAssets(sRoot As String, sCompany As String, sFinalJFL As String, sFeatclassList As String) As Integer
        Dim sConfigFile As String = sRoot & "\KportalHostedPostGIS.postgisconnection"
        Dim sTablename As String = "kglobal.tblasset"
        Dim sSQL As String = ""
        Dim sGeomField As String = "ST_AsText(geom)"
        Dim sScheme As String = EnsureSingleScheme(sFinalJFL)
        ' Without a single scheme, no query runs and the function returns 0.
        If sScheme = "" Then Return 0

        'Change geom export tp GPS or OSGB36
        'IMPORTXML2TOHOSTEDPOSTGIS commands and Fieldcrew settings Needs to match in order to export the correct coordsys.
        If pelritoUtils.GetConfigSettingMasterConsole(sCompany, "ASSIGNNORTHEASTING") = "true" Then
            Dim sSRID As String = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "SRID")
            If sSRID <> "" Then
                'Transform coordinates from WGS84 to the configured SRID
                sGeomField = "ST_AsText(ST_Transform(geom," & sSRID & "))"
            End If
        End If

        sSQL = "SELECT foid," & sGeomField & ",featclass,json FROM " & sTablename & " WHERE company = '" & Replace(sCompany, "'", "''") & "' AND featclass in (" & QuoteSqlLiteralList(sFeatclassList) & ") AND kglobal.jsonvalue(json,'Scheme')='" & Replace(sScheme, "'", "''") & "'"

        Dim PG As New pelrito.clsJFLtoPostGIS
        Dim sJobAssetsJFL As String = sRoot & "\Temp\JobAssets.JFL"
        ' "*" is passed as the feature class because the list can span several classes.
        Dim iResult As Integer = PG.RebuildJFLfromPostGISDBquery(sConfigFile, sTablename, "*", sSQL, sJobAssetsJFL)

        'Merge to current JFL
        If iResult > 0 Then
            ' Unlike the defect merge, every returned line is appended without any ParentID
            ' filtering.
            MergeJFLs(sFinalJFL, sJobAssetsJFL)
        End If

        Return iResult
    End Function
    '------------------------------------------------------------------------------------------------
    Private Shared Function QuotePgIdentifier(sName As String) As String
        ' The name is lower-cased to match PostgreSQL's folding of unquoted names, then any double
        ' quotes are doubled: RouteName becomes "routename".
        Return """" & sName.ToLowerInvariant().Replace("""", """""") & """"
    End Function
    '------------------------------------------------------------------------------------------------
    Private Shared Function QuoteSqlLiteralList(sList As String) As String
        Dim parts As New List(Of String)
        ' Items always split on commas, even inside quotes. One surrounding pair of single quotes
        ' is stripped and undoubled before re-quoting: "Pole, 'Tower'" gives 'Pole','Tower', and
        ' O'Neil gives 'O''Neil'. An empty list yields ''.
        For Each sItem In sList.Split(","c)
            Dim sValue As String = sItem.Trim()
            If sValue.Length >= 2 AndAlso sValue.StartsWith("'") AndAlso sValue.EndsWith("'") Then
                sValue = sValue.Substring(1, sValue.Length - 2).Replace("''", "'")
            End If
            parts.Add("'" & sValue.Replace("'", "''") & "'")
        Next
        Return String.Join(",", parts)
    End Function

End Class
