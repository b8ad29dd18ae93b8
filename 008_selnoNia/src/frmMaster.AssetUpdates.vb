' Rewrites JFL asset files (JSON-like records read and written one per line, with a job header
' line first) and the portal config files derived from them. Most routines read a whole file into
' memory and then reopen the same or a new path with a StreamWriter to write back a filtered or
' edited set of lines. Several routines expect an earlier step to have produced Temp\IISGEN.JFL
' under the root folder, and return quietly when it is absent. The batch coordinate path runs
' BatchCoordUpdate, then BatchCoordUpdateSingleFile for each CSV, then UpdateField and
' UpdateJobHeader, and finally copies the result into a queue folder. DXF imports run
' ConvertDXFToJFL, which calls UpdateJobHeader and then RemoveTextFeatures.
Imports pelritoOLELink
Imports System.IO


Partial Public Class frmMaster
    Inherits Form


    ''' <summary>
    ''' Looks up one feature by account and FOID and splits its geometry into separate line records
    ''' through ExplodePolyLineIntoLines. It writes them under a new job header into a timestamped
    ''' file in the digitiser JFLQueue folder and deletes each source feature that produced output.
    ''' The portal user is then notified with the count, or with "Foid Not Found" when the query
    ''' builds nothing.
    ''' </summary>
    Private Sub ExplodeSingleLinearAsset(sAccount As String, sRoot As String, sFOID As String, sPortalUserInfo As String)
        Dim sShortAcct As String = ReplaceFirst(sAccount, "K-", "")
        Dim sTempJFL As String = sRoot & "\Temp\SingleFeature.JFL"

        Dim sGeomField As String = "ST_AsText(geom)"

        ' The query returns geometry as WKT after ST_Transform to SRID 27700, so every record
        ' handed on carries projected coordinates rather than the stored ones.
        sGeomField = "ST_AsText(ST_Transform(geom,27700))" 'for mapinfo users use national grid coords

        Dim sPortalUserName = ExtractPortalUserName(sPortalUserInfo)

        ' Single quotes in the account and FOID are doubled, so an apostrophe stays inside the SQL
        ' string literal. The <TABLE> token is passed as it is to BuildSimpleJFL.
        Dim sSQL As String = "SELECT FOID," & sGeomField & ",featclass,fielduser,project,jobname,json FROM <TABLE> WHERE company='" & Replace(sShortAcct, "'", "''") & "' AND FOID='" & Replace(sFOID, "'", "''") & "'"
        ' Ticks change every 100 nanoseconds, so two explodes run a tick apart get different queue
        ' file names and do not overwrite each other.
        Dim sFinalJFL As String = _sDigitiserFolder & "\JFLQueue\FeatureExplode-" & Now.Ticks.ToString & ".JFL"
        ' A False result from BuildSimpleJFL is reported to the user as a missing FOID, and no
        ' queue file is created.
        If BuildSimpleJFL(sShortAcct, sTempJFL, sSQL) = False Then
            WritePortalNotification(sShortAcct, sPortalUserName, "Foid Not Found", "", "")
            Exit Sub
        End If

        Dim sJFLData() As String = File.ReadAllLines(sTempJFL)
        Dim sWriter As New StreamWriter(sFinalJFL)
        Dim sHeader As String = mkJobHeader("Manual Edit", sPortalUserName, sShortAcct)
        sWriter.WriteLine(sHeader)


        Dim iExplodeCount = 0
        For Each sRecord In sJFLData
            ' Each record's own _FOID is used for the delete, while the requested FOID is what
            ' goes to the explode helper.
            Dim sGeom As String = ExtractJSONfield("_GEOM", sRecord)
            Dim sFOIDField As String = ExtractJSONfield("_FOID", sRecord)
            If sGeom <> "" Then
                Dim sAppend As String = ExplodePolyLineIntoLines(sFOID, sGeom, sRecord)
                ' Output of 32 characters or fewer counts as nothing produced. The source feature
                ' is deleted only after its replacement lines are written, so a feature that
                ' yields no lines stays in place.
                If sAppend.Length > 32 Then
                    sWriter.WriteLine(sAppend)
                    Call DeleteFeaturesByFoids(sShortAcct, sFOIDField)

                    iExplodeCount = iExplodeCount + 1
                End If
            End If


        Next

        sWriter.Close()

        ' With zero features exploded, the queue file holds only the header, so it is deleted
        ' rather than left to be queued.
        If iExplodeCount < 1 Then
            DeleteFile(sFinalJFL)
            WritePortalNotification(sShortAcct, sPortalUserName, "0  Features Exploded", "", "")
        Else
            WritePortalNotification(sShortAcct, sPortalUserName, iExplodeCount.ToString & " Feature Explode Started", "", "")
        End If

    End Sub

    ''' <summary>
    ''' Rewrites IISGEN.JFL into Temp\Programme.JFL. Each record whose FOID is found in a programme
    ''' CSV gets one field set, and records that have a FOID but no match are dropped. For one
    ''' account the CSV is first compiled from the supplied file, and the fixed name Programme.CSV
    ''' is used from then on.
    ''' </summary>
    Private Sub ApplyProgrammeLookup(sAccount As String, sRoot As String, sProgrameCSV As String)
        Dim sShortAcct As String = ReplaceFirst(sAccount, "K-", "")
        If sShortAcct = "PriberenNI" Then
            CompileProgramFromPriberenCSV(sRoot, sProgrameCSV)
            sProgrameCSV = "Programme.CSV"
        End If


        Dim sIISJFL As String = sRoot & "\Temp\IISGEN.JFL"
        Dim sTempJFL As String = sRoot & "\Temp\Programme.JFL"
        Dim sProgrammeCSVFile As String = sRoot & "\" & sProgrameCSV
        ' Both inputs must exist. Otherwise nothing is written, and any earlier Programme.JFL is
        ' left untouched.
        If IO.File.Exists(sIISJFL) = False Then Exit Sub
        If IO.File.Exists(sProgrammeCSVFile) = False Then Exit Sub

        Dim sProgrammeData As List(Of String) = File.ReadAllLines(sProgrammeCSVFile).ToList
        Dim sJFLData() As String = File.ReadAllLines(sIISJFL)
        ' The name of the field to set is taken from index 1 of the CSV's first line. An empty CSV
        ' makes First throw before the output file is opened.
        Dim sForeignKeyField As String = getCSVField(1, sProgrammeData.First, ",")

        Dim sWriter As New StreamWriter(sTempJFL)

        Dim sHeader As String = mkJobHeader("ProgrammeBuilder", "ProgrammeBuilder", sShortAcct)
        sWriter.WriteLine(sHeader)
        For Each sRecord In sJFLData
            ' RemoveFieldsForReload is applied before the lookup, so records without a _FOID are
            ' also written in their reduced form.
            sRecord = RemoveFieldsForReload(sRecord)
            Dim sFOID As String = ExtractJSONfield("_FOID", sRecord)
            ' Records with no _FOID pass through. Records that have one survive only if
            ' FindProgrammeForFOID returns a non-empty programme.
            If sFOID <> "" Then
                Dim sProgramme As String = FindProgrammeForFOID(sFOID, sProgrammeData)
                If sProgramme <> "" Then
                    sRecord = UpdateJSONField(sForeignKeyField, sProgramme, sRecord)
                Else
                    ' Blanking the record is how it is dropped, because the write below skips
                    ' empty strings.
                    sRecord = ""
                End If
            End If
            If sRecord <> "" Then sWriter.WriteLine(sRecord)
        Next

        sWriter.Close()

    End Sub

    ''' <summary>
    ''' Copies a file into a sibling Archives folder under a name from MkUnique, so earlier backups
    ''' of the same file are kept. CreateDirectory does nothing when the folder already exists.
    ''' </summary>
    Private Sub BackupGenericFile(sFile As String)
        Dim sArchiveFolder = Path.GetDirectoryName(sFile) & "\Archives"
        Directory.CreateDirectory(sArchiveFolder)
        Dim sArchiveFile As String = MkUnique(sArchiveFolder & "\" & Path.GetFileName(sFile))
        CopyFile(sFile, sArchiveFile)
    End Sub

    ''' <summary>
    ''' Collects the distinct non-empty values of the task field from IISGEN.JFL in first-seen
    ''' order. In K-ScheduledTasks.csv it replaces every row whose first column equals the programme
    ''' title with one row per value. Each new row is laid out as title, key, label, account/asset,
    ''' field:key.
    ''' </summary>
    Private Sub BuildProgrammeScheduleCSV(sAccount As String, sRoot As String, sAsset As String, sProgrameTitle As String, sProgrameTaskField As String)
        Dim sShortAcct As String = ReplaceFirst(sAccount, "K-", "")
        Dim sIISJFL As String = sRoot & "\Temp\IISGEN.JFL"
        If IO.File.Exists(sIISJFL) = False Then Exit Sub

        Dim sNewLinks As New List(Of String)
        Dim sProcessedKeys As New List(Of String)
        Dim sJFLData() As String = File.ReadAllLines(sIISJFL)
        For Each sRecord In sJFLData
            Dim sKey As String = ExtractJSONfield(sProgrameTaskField, sRecord)
            If sKey <> "" Then
                If sProcessedKeys.Contains(sKey) = False Then
                    Dim sText As String = sKey
                    ' Only a key with exactly two underscores is shortened to its index-2 part.
                    ' For example, "A_B_C" gets the label "C", while "A_B" and "A_B_C_D" keep the
                    ' whole key as their label.
                    If getCharCount(sText, "_") = 2 Then sText = getCSVField(2, sText, "_")
                    Dim sLink As String = sProgrameTitle & "," & sKey & "," & sText & "," & sShortAcct & "/" & sAsset & "," & sProgrameTaskField & ":" & sKey
                    sProcessedKeys.Add(sKey)
                    sNewLinks.Add(sLink)
                End If
            End If
        Next

        Dim sCSVFile As String = _sPortalConfigFolder & "\" & sShortAcct & "\K-ScheduledTasks.csv"
        ' The backup is taken before the existence check and before the rewrite, so the pre-edit
        ' schedule is archived.
        BackupGenericFile(sCSVFile)
        If IO.File.Exists(sCSVFile) = False Then Exit Sub

        ' All lines are read before the StreamWriter truncates the same path. Rows for other
        ' titles, minus blank lines, are written back first, and the new rows are appended after
        ' them.
        Dim sCSVData() As String = File.ReadAllLines(sCSVFile)
        Dim swWriter As New StreamWriter(sCSVFile)
        For Each sLine In sCSVData
            Dim sTitle As String = getCSVField(0, sLine, ",")
            If sTitle = sProgrameTitle Then sLine = ""
            If sLine <> "" Then swWriter.WriteLine(sLine)
        Next

        For Each sNewLink In sNewLinks
            swWriter.WriteLine(sNewLink)
        Next

        swWriter.Close()

    End Sub

    ''' <summary>
    ''' Replaces a field only when its current value is non-empty. Missing or empty fields are not
    ''' added, so the record keeps its existing set of fields.
    ''' </summary>
    Private Function UpdateField(sJSON As String, sField As String, sNewVal As String)
        Dim sOldVal As String = ExtractJSONfield(sField, sJSON)
        If sOldVal <> "" Then
            sJSON = UpdateJSONField(sField, sNewVal, sJSON)
        End If
        Return sJSON
    End Function

    ''' <summary>
    ''' Pads with iLen spaces and then cuts, so the result is always exactly iLen characters. For
    ''' example, ("AB", 4) gives "AB  " and ("ABCDEF", 4) gives "ABCD".
    ''' </summary>
    Private Function FixStrLen(s As String, iLen As Integer) As String
        Dim sTemp As String = s & StrDup(iLen, " ")
        Return sTemp.Substring(0, iLen)
    End Function

    ''' <summary>
    ''' OpenOrCreate does not truncate, so the characters overwrite only the start of the LAY file
    ''' and the rest of its bytes stay. BinaryWriter encodes chars as UTF-8 by default, so an ASCII
    ''' header of 126 characters replaces exactly the first 126 bytes.
    ''' </summary>
    Private Sub UpdateLayerFileHeader(sTargetLAY As String, sNewHeader As String)

        Dim BW As New BinaryWriter(IO.File.Open(sTargetLAY, FileMode.OpenOrCreate))
        BW.Write(sNewHeader.ToCharArray())
        BW.Close()

    End Sub


    ''' <summary>
    ''' Returns the distinct non-empty values of sFieldName, in first-seen order, across records
    ''' where both parent fields equal the given values. Callers that pass empty strings for the
    ''' second pair match it only on lines where extracting the empty field name yields empty.
    ''' </summary>
    Private Function GetNestedBranch(sSourceJFL As String, sParentField1 As String, sParentValue1 As String, sParentField2 As String, sParentValue2 As String, sFieldName As String) As List(Of String)
        Dim sRecords() As String = System.IO.File.ReadAllLines(sSourceJFL)
        Dim sNewVals As New List(Of String)

        For Each sLine In sRecords
            Dim sVal1 As String = ExtractJSONfield(sParentField1, sLine)
            Dim sVal2 As String = ExtractJSONfield(sParentField2, sLine)
            If sVal1 = sParentValue1 And sVal2 = sParentValue2 Then
                Dim sVal As String = ExtractJSONfield(sFieldName, sLine)
                If sVal <> "" Then
                    If sNewVals.Contains(sVal) = False Then sNewVals.Add(sVal)
                End If

            End If
        Next

        Return sNewVals

    End Function

    ''' <summary>
    ''' Edits sContent in place. It finds the first plain-substring match of the field name and then
    ''' the list name after it. If the list exists, its quoted value is replaced with the joined
    ''' values. If not, ,"List":"values" is inserted before the next closing brace. For example,
    ''' with the list "P-R List" absent and the values S1 and S2, {"Scheme":{"t":"x"}} becomes
    ''' {"Scheme":{"t":"x","P-R List":"S1,S2"}}.
    ''' </summary>
    Private Sub UpdateFormDef(ByRef sContent As String, sFieldName As String, sListName As String, sListofValues As List(Of String))
        Dim sNewVals As String = ""
        Dim sNewContent As String = ""

        For Each sVal In sListofValues
            sNewVals = sNewVals & sVal & ","
        Next

        ' Joining with a trailing comma and then trimming turns S1 and S2 into "S1,S2". An empty
        ' list gives an empty value.
        sNewVals = sNewVals.Trim(",")

        Dim iSchemeIndex As Integer = sContent.IndexOf(sFieldName)
        If iSchemeIndex = -1 Then Exit Sub
        ' The search starts at the field's position, so a list of the same name earlier in the
        ' text is ignored.
        Dim iListIndex As Integer = sContent.IndexOf(sListName, iSchemeIndex)
        If iListIndex = -1 Then
            iListIndex = sContent.IndexOf("}", iSchemeIndex)
            If iListIndex = -1 Then Exit Sub
            sNewContent = sContent.Substring(0, iListIndex) & ",""" & sListName.Trim(""""c) & """:""" & sNewVals & """" & sContent.Substring(iListIndex)
        Else
            Dim iStartValIndex As Integer = sContent.IndexOf(":""", iListIndex)
            If iStartValIndex = -1 Then Exit Sub
            ' Adding 2 skips the colon and the opening quote. The tail taken from iEndValIndex
            ' starts at the closing quote, so that quote is kept.
            iStartValIndex = iStartValIndex + 2
            Dim iEndValIndex As Integer = sContent.IndexOf("""", iStartValIndex)
            If iEndValIndex = -1 Then Exit Sub
            sNewContent = sContent.Substring(0, iStartValIndex) & sNewVals & sContent.Substring(iEndValIndex)

        End If
        ' sNewContent stays empty only when neither branch built it, and in that case the content
        ' is left as it was.
        If sNewContent <> "" Then sContent = sNewContent

    End Sub

    ''' <summary>
    ''' Copies the file into an Archived subfolder with ticks inserted before the extension. For
    ''' example, JobCard.JSN becomes Archived\JobCard-&lt;ticks&gt;.JSN.
    ''' </summary>
    Private Sub ArchiveFile(sFile As String)
        Dim sFolder As String = Path.GetDirectoryName(sFile)
        Dim sArchiveFolder As String = sFolder & "\Archived"
        Directory.CreateDirectory(sArchiveFolder)
        Dim sBackupFormDef As String = sArchiveFolder & "\" & Path.GetFileNameWithoutExtension(sFile) & "-" & Now.Ticks.ToString & Path.GetExtension(sFile)
        CopyFile(sFile, sBackupFormDef)
    End Sub

    ''' <summary>
    ''' Rebuilds pick lists in the account's JobCard form definition from IISGEN.JFL. It archives
    ''' the file, edits the text in memory, and writes it once at the end, so an exception part way
    ''' through leaves the file unchanged.
    ''' </summary>
    Private Sub BuildProjectTree(sAccount As String, sRoot As String, sParentAsset As String)
        Dim sShortAcct As String = ReplaceFirst(sAccount, "K-", "")
        Dim sIISJFL As String = sRoot & "\Temp\IISGEN.JFL"
        Dim sFormDefFile As String = _sPortalConfigFolder & "\" & sShortAcct & "\Forms\JobCard.JSN"
        ArchiveFile(sFormDefFile)

        Dim sFormDef As String = IO.File.ReadAllText(sFormDefFile)

        ' Projects and regions are gathered separately, so the loops try every pairing. Pairs that
        ' no record shares give an empty scheme list, and the count check skips them.
        Dim sProjects As List(Of String) = GetNestedBranch(sIISJFL, "_CLASS", sParentAsset, "", "", "project")
        Dim sRegions As List(Of String) = GetNestedBranch(sIISJFL, "_CLASS", sParentAsset, "", "", "Region")


        For Each sProject In sProjects
            For Each sRegion In sRegions
                Dim sSchemes As List(Of String) = GetNestedBranch(sIISJFL, "Project", sProject, "Region", sRegion, "SchemeName")
                If sSchemes.Count > 0 Then
                    Dim sListName As String = """" & sProject & "-" & sRegion & " List"""
                    UpdateFormDef(sFormDef, "Scheme", sListName, sSchemes)
                    For Each sScheme In sSchemes
                        Dim sInspSchemes As List(Of String) = GetNestedBranch(sIISJFL, "Project", sProject, "SchemeName", sScheme, "HEPin")
                        ' Only a scheme that maps to exactly one HEPin value gets a "<scheme>
                        ' List". Schemes with no value or with several values are left alone.
                        If sInspSchemes.Count = 1 Then
                            Dim sInspSchemeList As String = sScheme & " List"
                            UpdateFormDef(sFormDef, "HEPin", sInspSchemeList, sInspSchemes)
                        End If
                    Next
                End If
            Next
        Next

        File.WriteAllText(sFormDefFile, sFormDef)

    End Sub
    ''' <summary>
    ''' Copies IISGEN.JFL, converts it to a GRP using a per-asset or shared style config, and for
    ''' one account rewrites the LAY header. It then zips the asset folder into the GlobalSync
    ''' outbox as "&lt;asset&gt;-&lt;asset&gt;.zip".
    ''' </summary>
    Private Sub BuildBackgroundMap(sAccount As String, sRoot As String, sAsset As String)
        Dim sShortAcct As String = ReplaceFirst(sAccount, "K-", "")

        Dim sIISJFL As String = sRoot & "\Temp\IISGEN.JFL"
        Dim sOutputFolder As String = sRoot & "\Temp\Backgrounds\" & sAsset
        Directory.CreateDirectory(sOutputFolder)
        ' The copied JFL sits beside the asset folder (the folder path plus .JFL), not inside it,
        ' so it stays out of the zip.
        Dim sOutputJFL As String = sOutputFolder & ".JFL"
        CopyFile(sIISJFL, sOutputJFL)

        ' A style file named for the asset takes precedence. Without one, the shared
        ' StyleConfig.TXT is used.
        Dim sStyleConfig As String = sRoot & "\Temp\StyleConfig-" & sAsset & ".TXT"
        If IO.File.Exists(sStyleConfig) = False Then
            sStyleConfig = sRoot & "\Temp\StyleConfig.TXT"
        End If

        Dim sOutputGRP As String = sOutputFolder & "\" & sAsset & ".GRP"
        Dim oConverter As New JFLtoGRP
        oConverter.ConvertJFLtoGRP(sOutputJFL, sOutputGRP, sStyleConfig)

        Dim sOutputLAY As String = sOutputFolder & "\" & sAsset & ".LAY"

        If sShortAcct = "PriberenNI" Then
            ' The header text is shorter than 126 characters, so FixStrLen pads it with spaces to
            ' fill a fixed 126-character slot.
            Dim sNewHeader As String = FixStrLen("***,128,AssetType,AssetID,NETWORK,DIRECTION,CARRIAGETYPE", 126)
            UpdateLayerFileHeader(sOutputLAY, sNewHeader)
        End If

        'Move GRP files to globalsync
        Dim sUPLOADSync As String = sRoot & "\TransferQueue\HTTPoutbox\GlobalSync"
        Dim sTempZip2 As String = sUPLOADSync & "\" & sAsset & "-" & sAsset & ".zip"
        ZipSpecificFiles(Path.GetDirectoryName(sOutputLAY), "*.*", sTempZip2, False)

    End Sub

    ''' <summary>
    ''' Converts a given JFL to GRP inside a folder named after it, zips that folder to sZIP, and
    ''' removes the folder. Because bDeployToPortals is set True, it then always copies the zip into
    ''' the account's GlobalSync outbox under the master console data folder. It returns Nothing in
    ''' every case.
    ''' </summary>
    Private Function BuildBackgroundMapFromJFL(sAccount As String, sJFL As String, sZIP As String)
        Dim bDeployToPortals As Boolean = True
        Dim sShortAcct As String = ReplaceFirst(sAccount, "K-", "")
        Dim sFileOnly As String = Path.GetFileNameWithoutExtension(sJFL)

        Dim sOutputFolder As String = Path.GetDirectoryName(sJFL) & "\" & sFileOnly
        Directory.CreateDirectory(sOutputFolder)

        Dim sStyleConfig As String = ""

        Dim sOutputGRP As String = sOutputFolder & "\" & sFileOnly & ".GRP"
        Dim oConverter As New JFLtoGRP
        oConverter.ConvertJFLtoGRP(sJFL, sOutputGRP, sStyleConfig)

        'zip  
        ZipSpecificFiles(sOutputFolder, "*.*", sZIP, True)

        ' Directory.Delete without the recursive flag succeeds only on an empty folder, so this
        ' step needs the zip step to have left the folder empty.
        Directory.Delete(sOutputFolder)

        If bDeployToPortals Then
            ' CreateDirectory builds the whole chain of folders, so the copy works even for an
            ' account with no outbox yet.
            Dim sTargetFolder As String = _sMasterConsoleDataFolder & "\" & sShortAcct & " Daldarix\TransferQueue\HTTPOutbox\GlobalSync"

            Directory.CreateDirectory(sTargetFolder)
            Dim sTargetZIP As String = sTargetFolder & "\" & Path.GetFileName(sZIP)
            CopyFile(sZIP, sTargetZIP)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Replaces the first line with a header built from the arguments, falling back to the old
    ''' header's value for any blank argument. Lines whose _CLASS extracts as empty are skipped,
    ''' which is how the old header is replaced instead of duplicated. If the file exists but is
    ''' empty, any blank argument makes sJFLData(0) throw.
    ''' </summary>
    Private Sub UpdateJobHeader(sBatchUpdateJFL As String, sCompany As String, sProject As String, sJob As String, sUser As String)
        If File.Exists(sBatchUpdateJFL) = False Then Exit Sub

        Dim sJFLData() As String = File.ReadAllLines(sBatchUpdateJFL)
        If sJob = "" Then sJob = ExtractJSONfield("Name", sJFLData(0))
        If sCompany = "" Then sCompany = ExtractJSONfield("Company", sJFLData(0))
        If sUser = "" Then sUser = ExtractJSONfield("User", sJFLData(0))
        If sProject = "" Then sProject = ExtractJSONfield("Project", sJFLData(0))

        Dim sWriter As New StreamWriter(sBatchUpdateJFL)

        ' For example, job J1, user Manual, project P and company C1 give
        ' {Name:"J1",User:"Manual",Project:"P",COMPANY:"C1"}, with a trailing comma.
        Dim sHeader As String = "{Name:""<JOBNAME>"",User:""<USER>"",Project:""<PROJECT>"",COMPANY:""<COMPANY>""},"
        sHeader = sHeader.Replace("<JOBNAME>", sJob)
        sHeader = sHeader.Replace("<USER>", sUser)
        sHeader = sHeader.Replace("<PROJECT>", sProject)
        sHeader = sHeader.Replace("<COMPANY>", sCompany)

        sWriter.WriteLine(sHeader)

        For Each sRecords In sJFLData
            If ExtractJSONfield("_CLASS", sRecords) = "" Then

            Else
                sWriter.WriteLine(sRecords)

            End If
        Next

        sWriter.Close()

    End Sub

    ''' <summary>
    ''' Sets one field in the header line only when the first line starts with "{Name". The other
    ''' lines are written back unchanged and in order. An empty file throws on sJFLData(0).
    ''' </summary>
    Private Sub UpdateJobHeaderComponet(sJFL As String, sField As String, sFieldVal As String)
        If File.Exists(sJFL) = False Then Exit Sub

        Dim sJFLData() As String = File.ReadAllLines(sJFL)
        If sJFLData(0).StartsWith("{Name") = False Then Exit Sub

        sJFLData(0) = ReplaceJSONfield(sField, sFieldVal, sJFLData(0))

        Dim sWriter As New StreamWriter(sJFL)
        sWriter.WriteLine(sJFLData(0))
        ' The counter skips index 0 because the edited header has already been written.
        Dim iLineNo As Integer = 0

        For Each sRecords In sJFLData
            If iLineNo > 0 Then
                sWriter.WriteLine(sRecords)
            End If
            iLineNo = iLineNo + 1
        Next

        sWriter.Close()


    End Sub

    ''' <summary>
    ''' Drops TEXT-class records and any record whose _GEOM contains "-". In WKT a minus sign marks
    ''' a negative coordinate, so every record with a negative coordinate value is dropped. Lines
    ''' where both extractions find nothing are kept.
    ''' </summary>
    Private Sub RemoveTextFeatures(sJFL As String)

        If File.Exists(sJFL) = False Then Exit Sub

        Dim sJFLData() As String = File.ReadAllLines(sJFL)


        Dim sWriter As New StreamWriter(sJFL)

        For Each sRecord In sJFLData
            Dim bRemove As Boolean = False
            Dim sGeom As String = ExtractJSONfield("_GEOM", sRecord)
            If ExtractJSONfield("_CLASS", sRecord) = "TEXT" Then bRemove = True
            If sGeom.Contains("-") Then bRemove = True
            If bRemove = False Then sWriter.WriteLine(sRecord)
        Next

        sWriter.Close()

    End Sub
    ''' <summary>
    ''' Does nothing when the target document already exists. Otherwise it points the docApp
    ''' redirect at the account and launches the external document builder, passing CREATEDOC and
    ''' the target path joined by "|".
    ''' </summary>
    Private Sub BuildNewDOCX(sAccount As String, sNewDOCX As String)
        Dim sShortAcct As String = ReplaceFirst(sAccount, "K-", "")
        If IO.File.Exists(sNewDOCX) = True Then
            Exit Sub
        End If

        UpdateRedirect(getAppPath() & "\docApp", sShortAcct)
        Dim sApp As String = getAppPath() & "\docApp\JFLtoDOCXtestContainer.exe"
        Dim sParam As String = "CREATEDOC|" & sNewDOCX

        Debug.Print(sParam)
        StartNewApp(sApp, sParam, True, True, False)
    End Sub

    ''' <summary>
    ''' Applies surveyed coordinates from a CSV to existing features loaded from PostGIS for the
    ''' company and job. For each matched row it rewrites the geometry and the East, North and
    ''' MHCoverLev values, appends the record to BatchUpdate.JFL, and finally queues that file as
    ''' &lt;job&gt;.JFL. It returns True on every path, so the caller renames every CSV it
    ''' processes.
    ''' </summary>
    Private Function BatchCoordUpdateSingleFile(sCSV As String, sCompany As String, sLocalRoot As String, sProjection As String) As Boolean

        Dim oPostgis As New pelrito.clsJFLtoPostGIS
        Dim sPrevCols As String = ""
        System.IO.Directory.CreateDirectory(sLocalRoot & "\Temp")
        Dim sOldFeatures As String = sLocalRoot & "\Temp\ExistingJSON.JFL"
        Dim sNewLocations As String = sLocalRoot & "\Temp\BatchUpdate.JFL"

        Dim sPGconn As String = sLocalRoot & "\KportalHostedPostGIS.postgisconnection"
        Dim sMasterTable As String = "kglobal.tblAsset" 'used for everything
        Dim sGeomField As String = "ST_AsText(geom)"


        sGeomField = "ST_AsText(ST_Transform(geom,27700))" 'for mapinfo users use national grid coords

        Dim oOldFeatures As List(Of String) = Nothing
        Dim sJobName As String = "" 'default to csv file name
        Dim sProjectName As String = ""
        Dim sUserName As String = ""

        ' Rows are appended below, so an earlier BatchUpdate.JFL must be removed first or its
        ' records would be queued again.
        DeleteFile(sNewLocations)
        Dim sIncomingLines() As String = IO.File.ReadAllLines(sCSV)
        Dim iUpdateCount As Integer = 0
        Dim bHeaderExists As Boolean = False

        For Each sIncoming As String In sIncomingLines
            If sPrevCols = "" Then
                sPrevCols = sIncoming
                ' The first line is the column header. Without the -E/X- marker the file is left
                ' unprocessed, but True is still returned, so it is archived anyway.
                If sPrevCols.Contains("-E/X-") = False Then
                    Return True
                End If

                If sPrevCols.StartsWith("Job Number") Then
                    bHeaderExists = True
                End If

            Else
                'determine if a SQL refresh is needed?

                Dim sCSVAssetID As String = ""
                Dim dCSVNewE, dCSVNewN As Double
                Dim dCSVNewZ As Double = 0
                Dim sUpdateField As String = ""

                If bHeaderExists Then


                    sJobName = getCSVField(0, sIncoming, ",")
                    sUpdateField = getCSVField(1, sPrevCols, ",")
                    sCSVAssetID = getCSVField(1, sIncoming, ",")
                    dCSVNewE = getCSVFieldN(2, sIncoming, ",")
                    dCSVNewN = getCSVFieldN(3, sIncoming, ",")
                    dCSVNewZ = getCSVFieldN(4, sIncoming, ",")

                Else

                    ' Without a "Job Number" header, the job name comes from the file name after
                    ' the first dash. For example, "P1-J42.csv" gives J42, and the ID, E, N and Z
                    ' columns start at index 0.
                    sJobName = Path.GetFileNameWithoutExtension(sCSV)
                    If sJobName.Contains("-") Then
                        sJobName = getCSVField(1, sJobName, "-")
                    End If
                    sUpdateField = getCSVField(0, sPrevCols, ",")
                    sCSVAssetID = getCSVField(0, sIncoming, ",")
                    dCSVNewE = getCSVFieldN(1, sIncoming, ",")
                    dCSVNewN = getCSVFieldN(2, sIncoming, ",")
                    dCSVNewZ = getCSVFieldN(3, sIncoming, ",")


                End If

                ' bNeedQuery is reset to True on every row. As a result, every row that has an ID
                ' and a positive easting reruns the query and reloads ExistingJSON.JFL, which fits
                ' header files where the job can vary by row.
                Dim bNeedQuery As Boolean = True

                ' A row that skips the query is still matched against whatever features an earlier
                ' row loaded.
                If bNeedQuery And sCSVAssetID <> "" And dCSVNewE > 0 Then
                    If bNeedQuery Then
                        Dim sSSquery As String = "Select foid," & sGeomField & ",featclass,company,fielduser,project,jobname,json,inspectjson FROM <TABLE> WHERE company ='" & Replace(sCompany, "'", "''") & "'"
                        'read existing ss
                        sSSquery = sSSquery & " AND jobname ='" & Replace(sJobName, "'", "''") & "'"
                        Dim iReadCount As Integer = RebuildJFLfrom3Tables(oPostgis, sPGconn, sSSquery, sOldFeatures)
                        ' A read count of zero or less ends the file at once. Nothing is queued,
                        ' although BatchUpdate.JFL keeps whatever earlier rows appended.
                        If iReadCount <= 0 Then
                            'something went wrong with rebuild - exit
                            Return True
                        End If
                        bNeedQuery = False
                        oOldFeatures = File.ReadAllLines(sOldFeatures).ToList

                    End If
                End If

                'find the old asset details in SS


                If oOldFeatures IsNot Nothing Then

                    If oOldFeatures.Count > 0 Then

                        Dim sOldJSON As String = ""
                        ' The loop does not stop at the first match, so when several features
                        ' share the ID the last one wins.
                        For Each sLine In oOldFeatures
                            Dim sField As String = ExtractJSONfield(sUpdateField, sLine)
                            If sField = sCSVAssetID Then sOldJSON = sLine
                        Next

                        If sOldJSON <> "" Then

                            Dim oPT As New pelritoMaths.dPT3d(dCSVNewE, dCSVNewN, dCSVNewZ)


                            ' UpdateField changes only fields that already hold values, so a
                            ' feature without MHCoverLev does not gain one. Coordinates use three
                            ' decimals under the current culture, so 345678.1 becomes
                            ' "345678.100".
                            sOldJSON = UpdateField(sOldJSON, "_GEOM", oPT.asWKT())
                            sOldJSON = UpdateField(sOldJSON, "East", oPT.X.ToString("0.000"))
                            sOldJSON = UpdateField(sOldJSON, "North", oPT.Y.ToString("0.000"))
                            sOldJSON = UpdateField(sOldJSON, "MHCoverLev", oPT.Z.ToString("0.000"))
                            ' Project and user are kept from the most recently updated feature and
                            ' later feed the queued header.
                            sProjectName = ExtractJSONfield("Project", sOldJSON)
                            sOldJSON = RemoveJSONfield("Project", sOldJSON)
                            sUserName = ExtractJSONfield("Fielduser", sOldJSON)
                            sOldJSON = RemoveJSONfield("FieldUser", sOldJSON)
                            sOldJSON = RemoveJSONfield("jobname", sOldJSON)

                            iUpdateCount = iUpdateCount + 1

                            ' When a removed field leaves the record ending in ",},", every ",},"
                            ' inside it is collapsed to "},".
                            If sOldJSON.EndsWith(",},") Then sOldJSON = sOldJSON.Replace(",},", "},")
                            AppendToFile(sNewLocations, sOldJSON)

                        End If

                    End If
                End If
            End If

        Next
        ' Progress reports updated rows against the size of the last loaded feature set.
        Dim iOldCount As Integer = If(oOldFeatures Is Nothing, 0, oOldFeatures.Count)
        AddProgress(iUpdateCount & "/" & iOldCount & " Records Updated")
        If sJobName = "" Then Return True

        If File.Exists(sNewLocations) = False Then Return True

        UpdateJobHeader(sNewLocations, sCompany, sProjectName, sJobName, sUserName)

        Dim sQueueFolder As String = "C:\daldarix\Digitiser\JFLqueue"
        Dim sJFLtargetToQueue As String = sQueueFolder & "\" & sJobName & ".JFL"
        ' The copy into the queue happens only when IsInsideFolder accepts the target path built
        ' from the job name.
        If IsInsideFolder(sQueueFolder, sJFLtargetToQueue) = False Then Return True
        CopyFile(sNewLocations, sJFLtargetToQueue)

        Return True

    End Function

    ''' <summary>
    ''' Processes every CSV in the upload folder. The projection setting defaults to OSGB when
    ''' unset. Each file whose processing returns True is renamed to a unique .bakCSV, so later
    ''' passes do not pick it up again.
    ''' </summary>
    Private Sub BatchCoordUpdate(sAccount As String, sUploadFolder As String, sLocalRoot As String)
        Dim sShortAcct As String = ReplaceFirst(sAccount, "K-", "")
        If IO.Directory.Exists(sUploadFolder) = False Then Exit Sub

        Dim sProjection As String = GetConfigSettingMasterConsole(sShortAcct, "GPSPROJECTION")
        If sProjection = "" Then sProjection = "OSGB"

        Dim sCSVS() As String = IO.Directory.GetFiles(sUploadFolder, "*.CSV")
        For Each sCSV In sCSVS

            Dim sNewName As String = ""
            If BatchCoordUpdateSingleFile(sCSV, sShortAcct, sLocalRoot, sProjection) Then
                sNewName = MkUnique(Path.ChangeExtension(sCSV, ".bakCSV"))
            End If

            If sNewName <> "" Then RenameFile(sCSV, sNewName)

        Next

    End Sub
    ''' <summary>
    ''' Converts a DXF with its text ignored, a single CAD layer, and the geometry type appended. It
    ''' derives the project and job from the file name, writes the header with user Manual, and then
    ''' removes TEXT and negative-coordinate records. For example, "Site7-Survey2.dxf" gives project
    ''' Site7 and job Survey2, and "A-B-C" gives A and B. It returns False only when the conversion
    ''' fails.
    ''' </summary>
    Private Function ConvertDXFToJFL(sDXF As String, sCompany As String, sExportFolder As String) As Boolean

        Dim sNewJFL As String = sExportFolder & "\" & Path.GetFileNameWithoutExtension(sDXF) & ".JFL"
        Dim oJtoA As New JFLtoASCII
        Dim sJFLDir As String = ""
        Call oJtoA.SetConversionSetting("IGNOREDXFTEXT", "True")
        Call oJtoA.SetConversionSetting("SINGLECADLAYER", "True")
        Call oJtoA.SetConversionSetting("APPENDDXFGEOMTYPE", "True")
        If oJtoA.ConvertDXFtoJFL(sDXF, sNewJFL, "") = False Then
            Return False
        End If

        Dim sProjectName As String = ""
        Dim sJobName As String = Path.GetFileNameWithoutExtension(sDXF)
        If sJobName.Contains("-") Then
            sProjectName = getCSVField(0, sJobName, "-")
            sJobName = getCSVField(1, sJobName, "-")
        End If

        UpdateJobHeader(sNewJFL, sCompany, sProjectName, sJobName, "Manual")

        RemoveTextFeatures(sNewJFL)

        Return True

    End Function

    ''' <summary>
    ''' Rewrites the JFL in place: all lines are read before the writer truncates the file. Lines
    ''' without a _CLASS are written back unchanged.
    ''' </summary>
    Private Sub RemapFields(sJFL As String, sRemapConfig As String)
        Dim sJFLData() As String = File.ReadAllLines(sJFL)
        Dim sWriter As New StreamWriter(sJFL)


        ' RemapHeader holds comma-separated entries. Only entries wrapped in asterisks act as
        ' class patterns, and each one is also the key for its new class name.
        Dim sFields As String() = GetSettingEx("RemapHeader", sRemapConfig, -1).Split(",")

        For Each sAssetJSON In sJFLData
            Dim sClass As String = ExtractJSONfield("_CLASS", sAssetJSON)
            If sClass <> "" Then
                Dim sNewClass As String = ""
                For Each sLookup In sFields
                    If sLookup.StartsWith("*") And sLookup.EndsWith("*") Then
                        ' Matching is a case-insensitive substring test, and the last matching
                        ' entry wins. For example, "*manhole*" matches the class "Foul Manhole".
                        Dim sZone As String = sLookup.Replace("*", "").ToLower
                        If sClass.ToLower.Contains(sZone) Then
                            sNewClass = GetSettingEx(sLookup, sRemapConfig, -1)
                        End If
                    End If
                Next

                If sNewClass <> "" Then

                    'modified from a change in feature class to capture changes at field level
                    sAssetJSON = UpdateJSONField("_CLASS", sNewClass, sAssetJSON)

                    Dim fieldNames As List(Of String) = ExtractJSONFieldNames(sAssetJSON)
                    For Each field In fieldNames
                        ' A field is renamed using the setting keyed "<newclass>-<field>". Only
                        ' occurrences preceded by a comma change, so a field written first after
                        ' the opening brace keeps its name.
                        Dim sNewField As String = GetSettingEx(sNewClass & "-" & field, sRemapConfig, -1)
                        If sNewField <> "" Then
                            sAssetJSON = sAssetJSON.Replace("," & field & ":", "," & sNewField & ":")
                        End If
                    Next
                End If

            End If

            sWriter.WriteLine(sAssetJSON)
        Next

        sWriter.Close()

    End Sub

    ''' <summary>
    ''' Remaps the temp JFL in place when the account has an import mapper. It then hands the temp
    ''' file to exactly one customisation, chosen by account name or prefix and by file name with
    ''' the first match winning, to produce the final JFL. The default is ResetHeader. It returns
    ''' True in every case.
    ''' </summary>
    Private Function PrepareJFLForImport(sTempJFL As String, sCompany As String, sFinalJFL As String) As Boolean
        'process JFL

        Dim sRemapConfig As String = _sPortalConfigFolder & "\" & sCompany & "\K-ImportMapper.TXT"
        If File.Exists(sRemapConfig) Then
            ' The remap runs before the branch, so every customisation receives remapped classes
            ' and field names.
            Call RemapFields(sTempJFL, sRemapConfig)
        End If

        Dim oCustomise As New clsCustomisations

        If sCompany = "ZENDATRA" Then
            oCustomise.ProcessZENDATRAJob(sTempJFL, sFinalJFL, sCompany)
        ElseIf sCompany = "GalraNo" Or sCompany = "KORECGROUP" Then
            oCustomise.ProcessGalraNoJob(sTempJFL, sFinalJFL, sCompany)
        ElseIf sCompany = "QuaviNix" And Path.GetFileName(sTempJFL).StartsWith("GPR") Then
            oCustomise.ExtractDepthsFrom3dGeom(sTempJFL, sFinalJFL, sCompany)
        ElseIf sCompany.StartsWith("HE-") And Path.GetFileName(sTempJFL).Contains("MLDefect") Then
            'special job for custom HE systems
            oCustomise.AnalysisMLDefects(sTempJFL, sFinalJFL, sCompany)
        ElseIf sCompany.StartsWith("HE-") And Path.GetFileName(sTempJFL).Contains("Tiles") Then
            'special job for custom HE systems
            oCustomise.AnalysisTiles(sTempJFL, sFinalJFL, sCompany)
        Else

            oCustomise.ResetHeader(sTempJFL, sFinalJFL, sCompany)

        End If

        Return True

    End Function
End Class
