Imports selnoNia.pelritoUtils
Imports System.IO

Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form
#Region "Members"
#End Region
#Region "Assignment"
    ''' <summary>
    ''' Builds the SQL that selects assets for an assignment, rebuilds the JFL at sJFL from PostGIS,
    ''' then filters it. The filter chooses the branch: "NA" gives a header-only file, "ADHOC|..."
    ''' gives a list of FOIDs, and anything else selects by company and feature class. A configured
    ''' direct query overrides that last branch. It returns False only when a rebuild call returns a
    ''' negative value. sEmail and sSMS are not read here.
    ''' </summary>
    Private Function PerformDBAssignment(ByVal sRoot As String, ByVal sCompany As String, ByVal sFeatclass As String, ByVal sJFL As String, ByVal sFilter As String, ByVal sFieldUser As String, ByVal sEmail As String, ByVal sSMS As String, ByVal sEXTRA As String, ByVal sProject As String, ByVal sSProgrameSet As String) As Boolean
        Dim sPostGISconnection As String = sRoot & "\KportalHostedPostGIS.postgisconnection"
        Dim sPostGISSourceTable As String = "kglobal.tblasset"
        Dim sPostGISquery As String = ""

        ' By default the geometry comes back in its stored SRID as WKT. Either setting below may
        ' wrap it in an ST_Transform.
        Dim sGeometryField As String = "ST_AsText(geom)"

        If GetConfigSettingMasterConsole(sCompany, "ASSIGNNORTHEASTING") = "true" Then
            Dim sPostGISsrid As String = GetConfigSettingMasterConsole(sCompany, "SRID")
            If sPostGISsrid <> "" Then
                sGeometryField = "ST_AsText(ST_Transform(geom," & sPostGISsrid & "))"
            End If
        End If
        ' An SRID of 4326 produces the same transform whether or not ASSIGNNORTHEASTING is set.
        If GetConfigSettingMasterConsole(sCompany, "SRID") = "4326" Then
            sGeometryField = "ST_AsText(ST_Transform(geom,4326))"
        End If
        Dim bGreyExport As Boolean = False

        ' "NA" returns before any query is built. The JFL then holds only the job header and a
        ' newline, and its folder is created first so the write has a directory to go into.
        If sFilter = "NA" Then
            Dim sHdr As String = mkJobHeader(Path.GetFileNameWithoutExtension(sJFL), sFieldUser, sCompany)
            Directory.CreateDirectory(Path.GetDirectoryName(sJFL))
            WriteCompleteFile(sJFL, sHdr & Environment.NewLine)
            Return True
        End If


        If GetConfigSettingMasterConsole(sCompany, "EXPORTINGRAY") = "true" Then
            bGreyExport = True
        End If
        Dim sSortOrder As String = GetConfigSettingMasterConsole(sCompany, "EXPORTSORTORDER")
        If sSortOrder = "" Then sSortOrder = "kcapdate"
        ' The filter looks like "ADHOC|F1|F2|". Trimming the pipes gives "ADHOC|F1|F2", and
        ' Substring(6) drops "ADHOC|" to leave "F1|F2". Doubling the quotes and turning the pipes
        ' into "','" then produces IN('F1','F2').
        If sFilter.StartsWith("ADHOC|") Then
            Dim sAdhocSourcetable As String = GetDirectConnectionSetting(sCompany, sFeatclass, "SOURCETABLE")
            sFilter = sFilter.Trim("|")
            Dim sFilterList As String = sFilter.Substring(6).Replace("'", "''").Replace("|", "','")
            AddProgress("ADHOC FILTERLIST:" & sFilterList)
            ' With no SOURCETABLE configured, the FOIDs are looked up in the shared asset table
            ' across all feature classes, which is why sFeatclass becomes "*".
            If sAdhocSourcetable = "" Then
                sPostGISquery = "Select foid," & sGeometryField & ",featclass,json,project,jobname FROM " & sPostGISSourceTable & " WHERE foid In('" & sFilterList & "')"
                sFeatclass = "*"
            Else
                Dim sSourceFOIDfield As String = GetDirectConnectionSetting(sCompany, sFeatclass, "SOURCEFOID")
                Dim sSourceGeomfield As String = GetDirectConnectionSetting(sCompany, sFeatclass, "SOURCEGEOMETRY")
                sPostGISSourceTable = sAdhocSourcetable
                sPostGISquery = "Select " & sSourceFOIDfield & ",ST_AsText(" & sSourceGeomfield & "),* FROM " & sPostGISSourceTable & " WHERE " & sSourceFOIDfield & " In('" & sFilterList & "')"
                sFeatclass = sFeatclass.Replace("View", "")
            End If
        Else
            Dim sQuerySource As String = GetDirectQuerySetting(sCompany, sFeatclass, "DATASOURCE")
            If sQuerySource = "" Then
                ' The company and feature class are quote-doubled before they go into the
                ' literals. The three checks below then rewrite only the featclass condition.
                sPostGISquery = "SELECT foid," & sGeometryField & ",featclass,json,inspectjson FROM " & sPostGISSourceTable & " WHERE company = '" & Replace(sCompany, "'", "''") & "' AND featclass='" & Replace(sFeatclass, "'", "''") & "'"
                ' A "*" feature class removes the featclass condition, so every class for the
                ' company is selected.
                If sFeatclass = "*" Then
                    sPostGISquery = sPostGISquery.Replace(" AND featclass='*'", "")
                End If
                ' These two rewrites keep the text before the first " AND ", which is the company
                ' condition, and replace the rest. When a value contains both "%" and " OR ", the
                ' IN form below wins because it runs second. For example, "Pole OR Mast" becomes
                ' featclass in('Pole','Mast').
                If sFeatclass.Contains("%") Then
                    sPostGISquery = sPostGISquery.Substring(0, sPostGISquery.IndexOf(" AND ")) & " AND featclass LIKE ('" & Replace(sFeatclass, "'", "''") & "')"
                End If

                If sFeatclass.Contains(" OR ") Then
                    sPostGISquery = sPostGISquery.Substring(0, sPostGISquery.IndexOf(" AND ")) & " AND featclass in('" & Replace(sFeatclass, "'", "''").Replace(" OR ", "','") & "')"
                End If
                Dim sExtraFilter As String = ""
                ' Here sEXTRA has the form "column|value". For example, "status|open" appends AND
                ' (status='open'). The column name goes in unquoted.
                If sEXTRA <> "" Then
                    sExtraFilter = " AND (" & getCSVField(0, sEXTRA, "|") & "='" & Replace(getCSVField(1, sEXTRA, "|"), "'", "''") & "')"
                    sPostGISquery &= sExtraFilter
                End If
            Else
                Dim sPostGISq As String = GetDirectQuerySetting(sCompany, sFeatclass, "QUERY")
                Dim sSourceTable As String = GetDirectConnectionSetting(sCompany, sQuerySource, "SOURCETABLE")
                ' A stored query that already has a WHERE gets the value after ':' in sFilter at
                ' its <jsonfilter> marker. Otherwise a case-insensitive match is appended. For
                ' example, "street:Main%" gives WHERE street ILIKE 'Main%'.
                If sPostGISq.Contains("WHERE") Then
                    sPostGISq = sPostGISq.Replace("<jsonfilter>", Replace(getCSVField(1, sFilter, ":"), "'", "''"))
                Else
                    Dim sWhere As String = "WHERE " & getCSVField(0, sFilter, ":") & " ILIKE '" & Replace(getCSVField(1, sFilter, ":"), "'", "''") & "'"
                    sPostGISq = sPostGISq & " " & sWhere
                End If
                Dim sExtraFilter As String = ""
                ' In this branch sEXTRA uses "column-v1|v2". For example, "zone-A|B" becomes AND
                ' (zone='A' OR zone='B'). Blank values are skipped, and the last 4 characters are
                ' cut to drop the trailing " OR ".
                If sEXTRA <> "" Then
                    sExtraFilter = " AND ("
                    Dim sColumn As String = getCSVField(0, sEXTRA, "-")
                    Dim sValuesList As String = getCSVField(1, sEXTRA, "-")
                    Dim sValues() As String = sValuesList.Split("|")
                    For Each sValue As String In sValues
                        If sValue.Trim <> "" Then
                            sExtraFilter &= sColumn & "='" & sValue.Trim.Replace("'", "''") & "' OR "
                        End If
                    Next
                    sExtraFilter = sExtraFilter.Substring(0, sExtraFilter.Length - 4) & ")"
                End If
                sPostGISq &= sExtraFilter
                ' Later steps take the data source name as the feature class. The filter is
                ' cleared, so FilterJFL gets an empty filter for this branch.
                sPostGISSourceTable = sSourceTable
                sPostGISquery = sPostGISq
                sFeatclass = sQuerySource
                sFilter = "" 'No json then.
                AddProgress("Assigntype4:" & sPostGISq & " " & sFeatclass)
            End If
        End If
        Dim oClsJFLtoPostGIS As New pelrito.clsJFLtoPostGIS
        If bGreyExport Then
            oClsJFLtoPostGIS.SetToGrayExport(True)
        End If
        ' Queries that still name the shared asset table go through the three-table rebuild with a
        ' <TABLE> placeholder. All other queries use the single-table rebuild with the explicit
        ' source table.
        If sPostGISquery.Contains("kglobal.tblasset") Then
            sPostGISquery = sPostGISquery.Replace("kglobal.tblasset", "<TABLE>")
            AddProgress("3Table:" & sPostGISquery)
            If sFieldUser = "Exporter" Then
                ' The column additions match only the ",project,jobname " text of the ADHOC
                ' default query. ORDER BY is added for the Exporter user whenever the sort order
                ' is not "NONE", and it defaults to kcapdate.
                sPostGISquery = sPostGISquery.Replace(",project,jobname ", ",project,jobname,fielduser ")
                sPostGISquery = sPostGISquery.Replace(",fielduser ", ",fielduser,ST_AsText(ST_Transform(ST_Centroid(geom),4326)) as llcentre ")
                If sSortOrder <> "NONE" Then
                    sPostGISquery &= " ORDER BY " & sSortOrder
                End If
            End If
            If RebuildJFLfrom3Tables(oClsJFLtoPostGIS, sPostGISconnection, sPostGISquery, sJFL) < 0 Then
                Return False
            End If
        Else
            AddProgress("1Table:" & sPostGISSourceTable & "=" & sPostGISquery)
            If oClsJFLtoPostGIS.RebuildJFLfromPostGISDBquery(sPostGISconnection, sPostGISSourceTable, sFeatclass, sPostGISquery, sJFL) < 0 Then
                Return False
            End If
        End If
        ' The ADHOC filter string has already been used to select the FOIDs, so FilterJFL gets an
        ' empty filter for it.
        If sFilter.StartsWith("ADHOC") Then
            FilterJFL(sJFL, "", sFieldUser, sCompany, sProject, sSProgrameSet)
        Else
            FilterJFL(sJFL, sFilter, sFieldUser, sCompany, sProject, sSProgrameSet)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Rebuilds the JFL for one company and one exact feature class, always transforming to the
    ''' configured SRID. It skips the wildcard, extra-filter and direct-query handling of
    ''' PerformDBAssignment. It then filters with empty filter, project and programme-set values.
    ''' </summary>
    Private Function PerformDBAssignmentRefresh(ByVal sRoot As String, ByVal sCompany As String, ByVal sFeatclass As String, ByVal sJFL As String, ByVal sFilter As String, ByVal sFieldUser As String, ByVal sEmail As String, ByVal sSMS As String, ByVal sEXTRA As String) As Boolean
        Dim sPostGISconnection As String = sRoot & "\KportalHostedPostGIS.postgisconnection"
        Dim sPostGISSourceTable As String = "kglobal.tblasset"
        Dim sPostGISquery As String = ""
        Dim sGeometryField As String = "ST_AsText(ST_Transform(geom, " & GetConfigSettingMasterConsole(sCompany, "SRID") & "))"
        sPostGISquery = "Select foid," & sGeometryField & ",featclass,json FROM " & sPostGISSourceTable & " WHERE company='" & Replace(sCompany, "'", "''") & "' AND featclass ='" & Replace(sFeatclass, "'", "''") & "'"
        Dim oClsJFLtoPostGIS As New pelrito.clsJFLtoPostGIS
        If oClsJFLtoPostGIS.RebuildJFLfromPostGISDBquery(sPostGISconnection, sPostGISSourceTable, sFeatclass, sPostGISquery, sJFL) < 0 Then
            Return False
        End If
        FilterJFL(sJFL, "", sFieldUser, sCompany, "", "")
        Return True
    End Function

#End Region
    ''' <summary>
    ''' Returns the path the file should have after the move, built from the new subfolder and the
    ''' original file name. The subfolder is created under the file's own folder first, so the move
    ''' has a destination.
    ''' </summary>
    Private Function MoveToSubFolder(ByVal sOrigFileName As String, ByVal sSubFolder As String) As String
        ' In dragdrop folder.
        Dim sParent As String = Path.GetDirectoryName(sOrigFileName)
        Dim sSubFolderPath As String = sParent & "\" & sSubFolder
        Directory.CreateDirectory(sSubFolderPath)
        MoveFile(sOrigFileName, sSubFolderPath)
        Return sSubFolderPath & "\" & Path.GetFileName(sOrigFileName)
    End Function
    ''' <summary>
    ''' Does nothing when the message root folder is missing. Otherwise it appends one line to
    ''' "&lt;company&gt;\&lt;fielduser&gt;.TXT", so messages build up in order per field user.
    ''' </summary>
    Private Sub CreateDeviceMessage(ByVal sCompany As String, ByVal sFieldUser As String, ByVal sMessage As String)
        If Not Directory.Exists(_sMessageFolder) Then Return
        Dim sFolder = _sMessageFolder & "\" & sCompany
        Directory.CreateDirectory(sFolder)
        Dim sFile As String = sFolder & "\" & sFieldUser & ".TXT"
        File.AppendAllText(sFile, sMessage & Environment.NewLine)
    End Sub
    ''' <summary>
    ''' Copies the CSV byte for byte under the HTML name. No table markup is produced here.
    ''' </summary>
    Private Sub CSVToHtmlTable(ByVal sCSV As String, ByVal sHTML As String)
        CopyFile(sCSV, sHTML)
    End Sub
    Private Sub ConvertJFLToSummary(ByVal sJFL As String, ByVal sHTML As String)
        Dim sHtmlFileName As String = ""
        Dim oJFLtoHTML As New JFLtoASCII
        oJFLtoHTML.ConvertJFLtoHTMLTable(sJFL, sHTML)

    End Sub
    ''' <summary>
    ''' Matches "FLOOR" or "ELEVATION" anywhere in the name, ignoring case and spaces, so "Ground
    ''' floor plan" counts. Any other name falls through to the Boolean default, False.
    ''' </summary>
    Private Function isFloorPLanPDF(ByVal sPDF As String) As Boolean
        Dim sPDFTest As String = sPDF.Replace(" ", "").ToUpper
        If sPDFTest.Contains("FLOOR") Then Return True
        If sPDFTest.Contains("ELEVATION") Then Return True
    End Function
    ''' <summary>
    ''' An old JPG is deleted first so that finding the JPG afterwards shows this run produced it.
    ''' Success is judged only by a .jpg with the PDF's base name appearing beside it after the
    ''' external converter runs.
    ''' </summary>
    Private Function ConvertPDFtoJPG(ByVal sPDF As String) As Boolean
        Dim sPDFtoJPG As String = "C:\DaldaRix\apps\PDFtoJPG\PDFtoJPG.exe"
        Dim sJPG As String = Path.ChangeExtension(sPDF, ".jpg")
        DeleteFile(sJPG)
        Dim bAutoRotate As Boolean = False
        Dim sPDFtoJPGparams As String = """file:" & sPDF & """"
        If bAutoRotate Then
            sPDFtoJPGparams &= " ""270"""

        End If
        StartNewApp(sPDFtoJPG, sPDFtoJPGparams, True, True, False)
        If Not File.Exists(sJPG) Then Return False
        Return True
    End Function
    Private Function RenamePDF(ByVal sOldName As String, ByVal sOldTaskJobName As String) As String
        Dim sNewName As String = Path.GetDirectoryName(sOldName) & "\" & sOldTaskJobName & "__" & Path.GetFileName(sOldName).Replace("-", "_")
        If sNewName = sOldName Then Return sNewName
        If sOldName.Contains("__") Then Return sOldName
        pauseForSecs(2)
        RenameFile(sOldName, sNewName)
        pauseForSecs(2)
        Return sNewName
    End Function
    ''' <summary>
    ''' Same rule as RenamePDF, with a "LIBRARYPDF_" prefix in front of the job name and no pauses.
    ''' </summary>
    Private Function RenameLibraryPDF(ByVal sOldName As String, ByVal sOldTaskJobName As String) As String
        Dim sNewName As String = Path.GetDirectoryName(sOldName) & "\" & "LIBRARYPDF_" & sOldTaskJobName & "__" & Path.GetFileName(sOldName).Replace("-", "_")
        If sNewName = sOldName Then Return sNewName
        If sOldName.Contains("__") Then Return sOldName
        RenameFile(sOldName, sNewName)
        Return sNewName
    End Function
    Private Sub DropUPloadJPGToKstoreTask(ByVal sNewTaskJPG As String, ByVal sCompany As String)
        Dim sTaskFolder As String = "C:\daldarix\dragdrop\TransferTasks"
        Directory.CreateDirectory(sTaskFolder)
        Dim sTaskFile As String = sTaskFolder & "\" & DateTime.Now.Ticks.ToString & ".TSK"
        Dim sTask As String = "SIMPLESEND," & sNewTaskJPG & "," & sCompany
        WriteCompleteFile(sTaskFile, sTask)
        _bTransferToKStoreNeeded = True
    End Sub
    ''' <summary>
    ''' Looks at every PDF in the upload's folder, not only the uploaded file. Returns -1 if that
    ''' folder is missing, 0 if it has no PDFs, and otherwise the number of plans converted to JPG.
    ''' </summary>
    Private Function ExplodePlanPDFintoSubTasksV1(ByVal sTask As String, ByVal sUpload As String, ByVal sCompany As String) As Integer
        ' A new JPG file is created with subtask.
        Dim sDragDropfolder As String = GetMyDaldarixFolder() & "\..\dragdrop"
        Dim sPDF As String = sDragDropfolder & "\" & sUpload
        Dim sParent As String = Path.GetDirectoryName(sPDF)
        If Not Directory.Exists(sParent) Then Return (-1)
        Dim sPDFs() As String = Directory.GetFiles(sParent, "*.PDF")
        If sPDFs.Count < 1 Then Return (0)
        Dim iCount As Integer = 0
        Dim sPart As String = ReadCompleteFile(sTask)
        ' Field 1 of the task line is taken as the job name. It is also the text swapped out in
        ' each sub-task.
        Dim sTaskJobName As String = getCSVField(1, sPart, ",")
        For Each sSrcPDF As String In sPDFs
            Dim sSrcName As String = Path.GetFileNameWithoutExtension(sSrcPDF)
            ' Non-plan PDFs are only renamed with the library prefix and get no sub-task.
            If Not isFloorPLanPDF(sSrcName) Then
                sSrcPDF = RenameLibraryPDF(sSrcPDF, sTaskJobName)
            Else
                sSrcPDF = RenamePDF(sSrcPDF, sTaskJobName)
                sSrcName = Path.GetFileNameWithoutExtension(sSrcPDF)
                If ConvertPDFtoJPG(sSrcPDF) Then
                    ' Sub-task files are numbered from 1 and move up out of InProgress. For
                    ' example, "C:\q\InProgress\77.TSK" gives "C:\q\77-1.TSK".
                    Dim sNewTask As String = (sTask.Substring(0, sTask.Length - 4) & "-" & (iCount + 1).ToString & ".TSK").Replace("\InProgress", "")
                    Dim sNewUpload As String = getCSVField(0, sUpload, "\") & "\" & sSrcName & ".JPG"
                    Dim sNewName As String = sSrcName
                    ' The swaps are plain text replacements of ",value,", so they only hit fields
                    ' surrounded by commas. Every such occurrence is changed.
                    Dim sNewPart As String = sPart.Replace("," & sUpload & ",", "," & sNewUpload & ",")
                    sNewPart = sNewPart.Replace("," & sTaskJobName & ",", "," & sNewName & ",")
                    sNewPart = sNewPart.Replace("Default Project", sTaskJobName)
                    WriteCompleteFile(sNewTask, sNewPart)
                    DropUPloadJPGToKstoreTask(sDragDropfolder & "\" & sNewUpload, sCompany)
                    iCount += 1
                End If
            End If
        Next
        Return iCount
    End Function

    ''' <summary>
    ''' Splits on commas, puts sNewVal in place of field iField and joins again. For example, field
    ''' 1 of "a,b,c" set to "X" gives "a,X,c". An index past the end leaves the line unchanged.
    ''' Quoted commas are not treated specially.
    ''' </summary>
    Private Function SetCSVField(ByVal iField As Integer, ByVal sNewVal As String, ByVal sLine As String)
        Dim sResult As String = ""
        Dim sSeparator As String = ","
        Dim sParts() As String = sLine.Split(sSeparator)
        For i As Integer = 0 To sParts.Length - 1
            If i = iField Then
                sResult &= sNewVal & sSeparator
            Else
                sResult &= sParts(i) & sSeparator
            End If
        Next
        Return sResult.Substring(0, sResult.Length - 1)
    End Function
    ''' <summary>
    ''' Differs from V1 in three ways. It reads the company's K-Uploads folder. It trims the job
    ''' name after its last '-', so "Job-3" becomes "Job". It sets task fields by position instead
    ''' of by text replacement.
    ''' </summary>
    Private Function ExplodePlanPDFintoSubTasksV2(ByVal sTask As String, ByVal sUpload As String, ByVal sCompany As String) As Integer
        ' A new JPG file is created with subtask.
        Dim sDragDropfolder As String = _sPortalConfigFolder & "\" & sCompany & "\K-Uploads"
        Dim sPDF As String = sDragDropfolder & "\" & sUpload
        Dim sParent As String = Path.GetDirectoryName(sPDF)
        If Not Directory.Exists(sParent) Then Return (-1)
        Dim sPDFs() As String = Directory.GetFiles(sParent, "*.PDF")
        If sPDFs.Count < 1 Then Return (0)
        Dim iCount As Integer = 0
        Dim sPart As String = ReadCompleteFile(sTask)
        Dim sTaskJobName As String = getCSVField(1, sPart, ",")
        Dim _sTaskJobName As String = sTaskJobName
        Dim i As Integer = sTaskJobName.LastIndexOf("-")
        If i > -1 Then
            sTaskJobName = sTaskJobName.Substring(0, i)
        End If
        For Each sSrcPDF As String In sPDFs
            Dim bFirstConversionNeeded As Boolean = False

            Dim sSrcName As String = Path.GetFileNameWithoutExtension(sSrcPDF)
            If isFloorPLanPDF(sSrcName) Then
                ' A PDF whose path already has "__" was renamed on an earlier run, so it is not
                ' renamed or converted again. It still yields a sub-task if its JPG exists, but no
                ' new upload task.
                If Not sSrcPDF.Contains("__") Then
                    sSrcPDF = RenamePDF(sSrcPDF, sTaskJobName)
                    sSrcName = Path.GetFileNameWithoutExtension(sSrcPDF)
                    bFirstConversionNeeded = True
                    ConvertPDFtoJPG(sSrcPDF)

                End If
                Dim sJPGtoCheck As String = Path.ChangeExtension(sSrcPDF, ".jpg")

                If File.Exists(sJPGtoCheck) Then
                    Dim sNewTask As String = (sTask.Substring(0, sTask.Length - 4) & "-" & (iCount + 1).ToString & ".TSK").Replace("\InProgress", "")
                    Dim sNewUpload As String = getCSVField(0, sUpload, "\") & "\" & sSrcName & ".JPG"
                    Dim sNewName As String = sSrcName
                    Dim sNewPart As String = sPart

                    ' Fields 1, 8 and 10 are overwritten by index. This depends on the task line
                    ' keeping that column order.
                    sNewPart = SetCSVField(1, sNewName, sNewPart) 'setpostname=sNewName
                    sNewPart = SetCSVField(8, sNewUpload, sNewPart) 'suribase=sNewUpload
                    sNewPart = SetCSVField(10, sTaskJobName, sNewPart) 'jobname=sTaskJobName
                    WriteCompleteFile(sNewTask, sNewPart)
                    If bFirstConversionNeeded Then
                        DropUPloadJPGToKstoreTask(sDragDropfolder & "\" & sNewUpload, sCompany)
                    End If
                    iCount += 1

                End If


            Else
                sSrcPDF = RenameLibraryPDF(sSrcPDF, sTaskJobName)
            End If

        Next
        Return iCount
    End Function

    ''' <summary>
    ''' Only the "PDFs" feature filter takes the V2 path. Every other value uses V1.
    ''' </summary>
    Private Function ExplodePlanPDFintoSubTasks(ByVal sTask As String, ByVal sUpload As String, ByVal sCompany As String, ByVal sFeatureFilter As String) As Integer
        If sFeatureFilter <> "PDFs" Then

            Return ExplodePlanPDFintoSubTasksV1(sTask, sUpload, sCompany)
        Else
            Return ExplodePlanPDFintoSubTasksV2(sTask, sUpload, sCompany)

        End If

    End Function
    ''' <summary>
    ''' Unzips the upload into a sibling folder named after the zip without its extension. Returns
    ''' -1 if that folder is missing and 0 if it holds a shapefile. Otherwise it makes one sub-task
    ''' per XML file or, if there are none, one per CSV file. With neither it returns the Integer
    ''' default, 0.
    ''' </summary>
    Private Function ExplodeZipintoSubTasks(ByVal sTask As String, ByVal sUpload As String) As Integer
        ' A new XML file is created with subtask.
        Dim sDragDropfolder As String = GetMyDaldarixFolder() & "\..\dragdrop\" & sUpload
        Dim sPDF As String = Path.GetDirectoryName(sDragDropfolder) & "\" & Path.GetFileNameWithoutExtension(sDragDropfolder)
        UnZipFolder(sDragDropfolder, sPDF)
        If Not Directory.Exists(sPDF) Then Return (-1)
        Dim sShpFiles() As String = Directory.GetFiles(sPDF, "*.shp")
        If sShpFiles.Count > 0 Then
            Return (0)
        End If
        Dim sXMLFiles() As String = Directory.GetFiles(sPDF, "*.XML")
        Dim iCount As Integer = 0

        If sXMLFiles.Count > 0 Then
            For Each XMLFile As String In sXMLFiles
                Dim FoidName As String = Path.GetFileNameWithoutExtension(XMLFile)

                ' The task file is read again for each XML file, and each sub-task starts from
                ' that same unchanged text.
                Dim sPart As String = ReadCompleteFile(sTask)
                Dim sTaskJobName As String = getCSVField(1, sPart, ",")
                Dim sNewTask As String = (sTask.Substring(0, sTask.Length - 4) & "-" & (iCount + 1).ToString & ".TSK").Replace("\InProgress", "")
                ' Dropping the last 4 characters assumes a ".zip"-style extension. For example,
                ' "in\batch.zip" with "F12.xml" gives "in\batch\F12.XML".
                Dim sNewUpload As String = sUpload.Substring(0, sUpload.Length - 4) & "\" & FoidName & ".XML"
                Dim sNewName As String = FoidName & "-" & sTaskJobName
                Dim sNewPart As String = sPart.Replace("," & sUpload & ",", "," & sNewUpload & ",")
                sNewPart = sNewPart.Replace("," & sTaskJobName & ",", "," & sNewName & ",")
                WriteCompleteFile(sNewTask, sNewPart)
                iCount += 1
            Next
            Return sXMLFiles.Count
        Else

            Dim sCSVfiles() As String = Directory.GetFiles(sPDF, "*.CSV")
            If sCSVfiles.Count > 0 Then
                For Each sCSVFile As String In sCSVfiles
                    Dim FoidName As String = Path.GetFileNameWithoutExtension(sCSVFile)
                    Dim sPart As String = ReadCompleteFile(sTask)
                    Dim sTaskJobName As String = getCSVField(1, sPart, ",")
                    Dim sNewTask As String = (sTask.Substring(0, sTask.Length - 4) & "-" & (iCount + 1).ToString & ".TSK").Replace("\InProgress", "")
                    Dim sNewUpload As String = sUpload.Substring(0, sUpload.Length - 4) & "\" & FoidName & ".CSV"
                    Dim sNewName As String = FoidName
                    Dim sNewPart As String = sPart.Replace("," & sUpload & ",", "," & sNewUpload & ",")
                    sNewPart = sNewPart.Replace("," & sTaskJobName & ",", "," & sNewName & ",")
                    WriteCompleteFile(sNewTask, sNewPart)
                    iCount += 1
                Next
                Return iCount

            Else
            End If
        End If

    End Function
    ''' <summary>
    ''' Form definitions live as "&lt;form&gt;.JSN" under the company's Forms folder.
    ''' </summary>
    Private Function GetMasterFormFilePath(ByVal sCompany As String, ByVal sFormName As String) As String
        Return GetMyMasterConsoleRootFolder(sCompany) & "\Forms\" & sFormName & ".JSN"
    End Function
    ''' <summary>
    ''' This is a raw text search of the form file, so a field name that appears anywhere in it,
    ''' even inside a longer name, counts as present. A missing form gives False.
    ''' </summary>
    Private Function doesFormContainsField(ByVal sCompany As String, ByVal sCLASS As String, ByVal sField As String) As Boolean
        Dim sJSNfilePath As String = GetMasterFormFilePath(sCompany, sCLASS)
        If Not File.Exists(sJSNfilePath) Then Return False
        Dim sContent As String = File.ReadAllText(sJSNfilePath)
        If sContent.Contains(sField) Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Reads every line before opening the writer. The writer truncates the file, so this order is
    ''' what keeps the content. Only feature lines, those with a _CLASS, are changed, and only when
    ''' the line or its form mentions the field. Returns the number of lines updated.
    ''' </summary>
    Private Function UpdateTaskAssignmentField(ByVal sCompany As String, ByVal sJFL As String, ByVal sField As String, ByVal sValue As String) As Integer
        Dim iCount As Integer = 0
        If Not File.Exists(sJFL) Then Return (0)
        Dim sLines() As String = File.ReadAllLines(sJFL)
        Dim oSW As New StreamWriter(sJFL)
        For Each sLine As String In sLines
            Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
            If sClass <> "" Then
                If sLine.ToLower.Contains(sField.ToLower) = True Or doesFormContainsField(sCompany, sClass, sField) Then
                    sLine = UpdateJSONField(sField, sValue, sLine)
                    iCount += 1
                End If
            End If
            oSW.WriteLine(sLine)
        Next
        oSW.Close()
        Return iCount
    End Function
    ''' <summary>
    ''' The first line that has a Name, normally the header, is renamed "Live" and its old name is
    ''' kept. Every later feature line then gets that old name as TaskName.
    ''' </summary>
    Private Function RenameJobToLive(ByVal sJFL As String) As Integer
        Dim iCount As Integer = 0
        If Not File.Exists(sJFL) Then Return (0)
        Dim sLines() As String = File.ReadAllLines(sJFL)
        Dim oSW As New StreamWriter(sJFL)
        Dim sJobName As String = ""

        For Each sLine As String In sLines
            If sJobName = "" Then
                sJobName = ExtractJSONfield("Name", sLine)
                If sJobName <> "" Then
                    sLine = UpdateJSONField("Name", "Live", sLine)
                End If
            Else
                If ExtractJSONfield("_CLASS", sLine) <> "" Then
                    sLine = UpdateJSONField("TaskName", sJobName, sLine)
                End If
            End If

            oSW.WriteLine(sLine)
        Next
        oSW.Close()
        Return iCount
    End Function
    ' jobname is available in postgis attributes only. It should not be exported to hhts
    Private Function RemoveJobnameFromFeatures(ByVal sJFL As String) As Integer
        ' Rewrites the file in place, removing jobname only from feature lines and leaving header
        ' lines as they were.
        Dim iCount As Integer = 0
        If Not File.Exists(sJFL) Then Return (0)
        Dim sLines() As String = File.ReadAllLines(sJFL)
        Dim oSW As New StreamWriter(sJFL)
        For Each sLine As String In sLines

            If ExtractJSONfield("_CLASS", sLine) <> "" Then
                If sLine.Contains("jobname") Then
                    sLine = RemoveJSONfield("jobname", sLine)
                End If
            End If
            oSW.WriteLine(sLine)
        Next
        oSW.Close()
        Return iCount
    End Function
    ''' <summary>
    ''' "&lt;CLASS&gt;" and "&lt;FOID&gt;" resolve per line to that feature's own value. Any other
    ''' marker is written literally. A value of "GeneralDefect" only fills an empty field, while any
    ''' other value always overwrites. Returns the number of lines written to.
    ''' </summary>
    Private Function ApplyTaskAssignmentField(ByVal sJFL As String, ByVal sField As String, ByVal sValueMarker As String) As Integer
        Dim iCount As Integer = 0
        If Not File.Exists(sJFL) Then Return (0)
        Dim sLines() As String = File.ReadAllLines(sJFL)
        Dim oSW As New StreamWriter(sJFL)
        Dim sValue As String = sValueMarker
        For Each sLine As String In sLines
            ' QUICK WORKAROUND FOR defect.... Defects are not created and rebuilt after assignment. THEY are sent as generic information.
            ' As assignment has to set the asset in the standing data else xrefs do not work
            If ExtractJSONfield("_CLASS", sLine) <> "" Then
                Dim bUpdateClassName As Boolean = True
                If sValueMarker = "<CLASS>" Then
                    sValue = ExtractJSONfield("_CLASS", sLine)
                End If
                If sValueMarker = "<FOID>" Then
                    sValue = ExtractJSONfield("_FOID", sLine)
                End If
                If sValue = "GeneralDefect" Then
                    bUpdateClassName = False
                End If
                If ExtractJSONfield(sField, sLine) = "" Or bUpdateClassName Then
                    sLine = UpdateJSONField(sField, sValue, sLine)
                    iCount += 1
                End If
            End If
            oSW.WriteLine(sLine)
        Next
        oSW.Close()
        Return iCount
    End Function
    ''' <summary>
    ''' Returns the project of the first feature line that has both a project and a _CLASS. Returns
    ''' "" when there is no such line or no file.
    ''' </summary>
    Private Function GuessProjectFromJFL(ByVal sJFL As String) As String
        If Not File.Exists(sJFL) Then Return ""
        Dim sLines() As String = File.ReadAllLines(sJFL)
        For Each sLine As String In sLines
            Dim sProject As String = ExtractJSONfield("project", sLine)
            Dim sCLASS As String = ExtractJSONfield("_CLASS", sLine)
            If sProject <> "" And sCLASS <> "" Then
                Return sProject
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Every ".." in each line becomes ":" before the copy is written to the queue folder under the
    ''' same file name, replacing any file already there.
    ''' </summary>
    Private Sub CopyToJFLQueue(ByVal sJFL As String)
        Dim sJFLfolder As String = "C:\daldarix\Digitiser\JFLqueue"
        Dim sDest As String = sJFLfolder & "\" & Path.GetFileName(sJFL)
        AddProgress("Copying in inbox " & sDest)
        Dim sLines() As String = File.ReadAllLines(sJFL)
        Dim oList As New List(Of String)
        For Each sLine As String In sLines
            sLine = sLine.Replace("..", ":")
            oList.Add(sLine)
        Next
        File.WriteAllLines(sDest, oList.ToArray)
    End Sub
    ''' <summary>
    ''' Builds one JobStatus record with a placeholder point geometry. The FOID is "JC-" plus the
    ''' first three characters of the company, so a shorter company name makes Substring throw.
    ''' AssetList joins the FOIDs of the feature lines with semicolons, for example "A1;B2".
    ''' </summary>
    Private Function BuildSummaryRecord(ByVal sCompany As String, ByVal sJobName As String, ByVal sLines() As String) As String
        Dim sFoids As String = ""
        Dim sRec As String = "{"
        sRec &= mkJSONpair("_CLASS", "JobStatus") & ","
        sRec &= mkJSONpair("_GEOM", "POINT(0 0)") & ","
        sRec &= mkJSONpair("_FOID", "JC-" & sCompany.Substring(0, 3) & "-" & sJobName) & ","
        sRec &= mkJSONpair("JobStatus", "Assigned") & ","
        For Each sLine As String In sLines
            Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
            Dim sFoid As String = ExtractJSONfield("_FOID", sLine)
            If sClass <> "" And sFoid <> "" Then
                sFoids &= sFoid & ";"
            End If
        Next
        sFoids = sFoids.Trim(";")
        sRec &= mkJSONpair("AssetList", sFoids) & "}"
        Return sRec
    End Function
    ''' <summary>
    ''' Writes "&lt;job&gt;-Summary.JFL" to the queue with the source's first line as the header and
    ''' the summary record after it. A missing or empty JFL produces nothing.
    ''' </summary>
    Private Sub CreateSummaryJobStatus(ByVal sCompany As String, ByVal sJFL As String)
        If Not File.Exists(sJFL) Then Return
        Dim sJFLfolder As String = "C:\daldarix\Digitiser\JFLqueue"
        Dim sJobName As String = Path.GetFileNameWithoutExtension(sJFL)
        Dim sJFLdest As String = sJFLfolder & "\" & sJobName & "-Summary.JFL"
        AddProgress("Creating inbox " & sJFLdest)
        Dim sLines() As String = File.ReadAllLines(sJFL)
        If sLines.Count < 1 Then Return
        Dim sHeader As String = sLines(0)
        Dim sSummary As String = BuildSummaryRecord(sCompany, sJobName, sLines)
        Dim oList As New List(Of String)
        oList.Add(sHeader)
        oList.Add(sSummary)
        File.WriteAllLines(sJFLdest, oList.ToArray)
    End Sub
    ''' <summary>
    ''' Copies the uploaded zip next to the outbox JFL as "&lt;job&gt;-&lt;job&gt;.ZIP", for example
    ''' "J1-J1.ZIP". The source is then renamed to a unique .bakZIP, so it no longer has its .zip
    ''' name.
    ''' </summary>
    Private Sub CopyBackgroundMapSyncToSendFolder(ByVal sUpload As String, ByVal sOutboxJFL As String)

        Dim sDragDropfolder As String = GetMyDaldarixFolder() & "\..\dragdrop\" & sUpload
        If Not File.Exists(sDragDropfolder) Then Return
        Dim sJobname As String = Path.GetFileNameWithoutExtension(sOutboxJFL)
        Dim sUploadName As String = Path.GetDirectoryName(sOutboxJFL) & "\" & sJobname & "-" & sJobname & ".ZIP"
        CopyFile(sDragDropfolder, sUploadName)
        Dim sbakName As String = MkUnique(Path.ChangeExtension(sDragDropfolder, ".bakZIP"))
        RenameFile(sDragDropfolder, sbakName)
    End Sub
    ''' <summary>
    ''' Averages X and Y over every line with a _GEOM, each parsed by the dPT3d string constructor.
    ''' For example, points (0,0) and (10,20) give (5,10). Z stays 0, and with no geometry the
    ''' result is (0,0,0).
    ''' </summary>
    Private Function CalcJobCentre(ByVal sJFL As String) As pelritoMaths.dPT3d
        Dim dpt As New pelritoMaths.dPT3d(0.0, 0.0, 0.0)
        Dim dptTotal As New pelritoMaths.dPT3d(0.0, 0.0, 0.0)
        Dim iCount As Integer = 0
        If Not File.Exists(sJFL) Then Return dpt
        Dim sLines() As String = File.ReadAllLines(sJFL)
        For Each sLine As String In sLines
            Dim sGeom As String = ExtractJSONfield("_GEOM", sLine)

            If sGeom <> "" Then
                Dim dptLoc As New pelritoMaths.dPT3d(sGeom)
                dptTotal.X += dptLoc.X
                dptTotal.Y += dptLoc.Y
                iCount += 1
            End If
        Next
        If iCount > 0 Then
            dpt.X = dptTotal.X / iCount
            dpt.Y = dptTotal.Y / iCount
        End If
        Return dpt
    End Function

End Class
