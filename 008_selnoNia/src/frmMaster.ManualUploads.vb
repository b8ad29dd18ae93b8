Imports System.IO
Imports pelrito.clsJFLtoPostGIS
Imports fenveNia
Imports pelritoJFLtoIceDOCX
Imports pelritoMaths.pelritoMaths
Imports pelritoOLELink.pelritoCommandLine
Imports pelritoUtils.pelritoUtils
Imports Newtonsoft.Json
Imports Rebex.Net

Partial Public Class frmMaster
    Inherits Form

    ''' <summary>
    ''' Rebuilds the JFL at sJFL from the project's rows in PostGIS, then rewrites every line
    ''' through mkForceDaldarixJSON. The output file is deleted first, so a stale file never
    ''' survives a failed query. A negative result from RebuildJFLfrom3Tables is returned as 0, so
    ''' callers cannot tell a failure from an empty result.
    ''' </summary>
    Private Function RebuildJFLFromProjectData(sCompany As String, sProject As String, sFeatures As String, sJFL As String) As Integer
        DeleteFile(sJFL)
        Dim sTempJFLlist As String()
        Dim swTempJFL As StreamWriter
        Dim nRes As Integer

        ' Turns a comma list into a quoted SQL IN list, doubling embedded quotes. For example, A,B
        ' becomes 'A','B', and O'Neil becomes 'O''Neil'.
        Dim sFeaturesSQL = "'" & sFeatures.Replace("'", "''").Replace(",", "','") & "'"

        Dim PG As New pelrito.clsJFLtoPostGIS
        Dim sPostGISServer As String
        Dim sQuery As String
        Dim sPostGISConnectionFile As String

        sPostGISConnectionFile = GetMyMasterConsoleRootFolder(sCompany) & "\KportalHostedPostGIS.postgisconnection"
        sPostGISServer = sPostGISConnectionFile
        Dim sSQLGeom As String = "ST_AsText(geom)"
        ' Geometry is reprojected in SQL only when ASSIGNNORTHEASTING is "true" and an SRID is
        ' configured. Otherwise the stored coordinates are returned unchanged.
        If GetConfigSettingMasterConsole(sCompany, "ASSIGNNORTHEASTING") = "true" Then
            Dim sSRID As String = GetConfigSettingMasterConsole(sCompany, "SRID")
            If sSRID <> "" Then
                sSQLGeom = "ST_AsText(ST_Transform(geom," & sSRID & "))"
            End If
        End If
        sQuery = "SELECT foid," & sSQLGeom & ",featclass,company,fielduser,jobname,project,json,inspectjson FROM <TABLE> WHERE company = '" & Replace(sCompany, "'", "''") & "' AND project = '" & Replace(sProject, "'", "''") & "' AND featclass in (" & sFeaturesSQL & ")"
        nRes = RebuildJFLfrom3Tables(PG, sPostGISServer, sQuery, sJFL)

        If nRes < 0 Then
            RebuildJFLFromProjectData = 0
            Exit Function
        End If

        'fix json
        Dim sTmp As String

        ' All lines are read into memory before the StreamWriter is opened on the same path.
        ' Opening the writer truncates the file, so reading afterwards would lose the data.
        sTempJFLlist = File.ReadAllLines(sJFL)
        swTempJFL = New StreamWriter(sJFL)
        For Each sTmp In sTempJFLlist
            swTempJFL.WriteLine(mkForceDaldarixJSON(sTmp))
        Next
        swTempJFL.Close()
        Return nRes

    End Function

    ''' <summary>
    ''' Downloads OS features and applies surface types to produce sNewJFL. sJFL is either an
    ''' existing JFL path or, when it has no ".JFL" in it, a project name whose data is rebuilt into
    ''' a temporary file first.
    ''' </summary>
    Private Sub SurfaceTypeApplication(sAccount As String, sJFL As String, sNewJFL As String, sFeatures As String)
        Dim osf As New frmExtras
        Dim bImportedProjectData As Boolean
        bImportedProjectData = False
        Dim bAssets As Boolean = False
        Dim sCompany As String = ReplaceFirst(sAccount, "K-", "")

        ' A project name is rebuilt into a .TMP file next to sNewJFL. That temporary file is
        ' deleted at the end, and bAssets tells ApplySurfaceTypes the input came from project
        ' data.
        If sJFL.ToUpper.Contains(".JFL") = False Then
            'dont' assume it's a JFL - lets re-build it
            Dim sProject As String = sJFL
            sJFL = Path.ChangeExtension(sNewJFL, ".TMP")
            RebuildJFLFromProjectData(sCompany, sProject, sFeatures, sJFL)
            bImportedProjectData = True
            bAssets = True
        End If


        ' Processing only happens when the input is longer than 32 bytes. Otherwise the form is
        ' just closed and sNewJFL is not written.
        If GetFileLength(sJFL) > 32 Then
            Directory.CreateDirectory(Path.GetDirectoryName(sNewJFL))
            osf.DownloadAllOSFeatures(sJFL, sNewJFL, sFeatures)

            osf.ApplySurfaceTypes(sCompany, sJFL, sNewJFL, sFeatures, bAssets)
        End If
        osf.Close()

        If bImportedProjectData Then DeleteFile(sJFL)
    End Sub


    ''' <summary>
    ''' Queues a job-deletion command by writing a JSON request into a .djc file named after the
    ''' job. Company and job are substituted into the template as raw text, and a second call for
    ''' the same job overwrites the earlier file.
    ''' </summary>
    Private Sub SetDeleteOnOldJob(sCompany As String, sJob As String)
        Dim sReq As String
        sReq = "{""Command"":""Reflection.Commands.SetIsDeletedByJobName"",""Parameters"":[{""Schema"":""kglobal"",""Company"":""<COMPANY>"",""JobName"":""<JOBNAME>"",""TimeOut"":""239"",""MoveOnCompletion"":true,""MoveOnFail"":true,""DeleteOnCompletion"":false}]}"
        sReq = sReq.Replace("<COMPANY>", sCompany)
        sReq = sReq.Replace("<JOBNAME>", sJob)

        Dim sDJCFile As String
        sDJCFile = "C:\k-matic\Digitiser\sqlexecuter\" & sJob & ".djc"
        Directory.CreateDirectory(Path.GetDirectoryName(sDJCFile))
        File.WriteAllText(sDJCFile, sReq)

    End Sub


    ''' <summary>
    ''' Returns the MX point nearest to the asset in plan (X/Y only; Z is ignored), considering only
    ''' points closer than 25 units. For example, MX points at distances 30, 10 and 5 return the one
    ''' at 5. If every MX is 25 or more away, or the list is empty, the result is Nothing.
    ''' </summary>
    Private Function FindCLosestMXdot(ptMXs As List(Of dPT3d), dptAsset As dPT3d) As dPT3d
        Dim dClosest As Double = 25
        Dim ptRes As dPT3d = Nothing
        For Each MX As dPT3d In ptMXs
            Dim dDist As Double = pelritoMaths.GetDist(dptAsset.X, dptAsset.Y, MX.X, MX.Y)
            If dDist < dClosest Then
                ptRes = MX
                dClosest = dDist
            End If
        Next
        Return ptRes
    End Function

    ''' <summary>
    ''' Sets every vertex of a POINT, LINESTRING or POLYGON WKT to the same Z. POLYGON output is
    ''' written closed, and other multi-point shapes are written open.
    ''' </summary>
    Private Function mk3Dwkt(sWKT As String, dApplyZ As Double) As String
        If sWKT.StartsWith("POINT") Then
            Dim pt As New dPT3d(sWKT)
            pt.Z = dApplyZ
            Return pt.asWKT
        Else
            Dim bClose As Boolean
            If sWKT.StartsWith("POLYGON") Then bClose = True

            Dim lsPts As New List(Of dPT3d)
            WKTtoPTS(sWKT, lsPts)
            For Each pt In lsPts
                pt.Z = dApplyZ
            Next
            Return PolyLinetoWKT(lsPts, bClose)
        End If
    End Function

    'take a 2D JFL along with the MX JFL and bury the assets below the sea floor level
    Private Sub mk3DJFL(s2DJFL As String, sMXJFL As String, sJFL As String)
        ' Each asset vertex is placed at the nearest MX level minus this depth. For example, an MX
        ' with Z 5.0 puts the asset at 2.8.
        Dim dDepthOfAssetBelowSeaBed As Double = 2.2
        If Not File.Exists(s2DJFL) Then Exit Sub
        Dim s2DLines As String() = File.ReadAllLines(s2DJFL)
        Dim sMXLines As String() = File.ReadAllLines(sMXJFL)

        ' sort into lists
        Dim lsMXs As New List(Of dPT3d)
        ' The MX file is read fully first so every asset lookup searches the same list. Each MX's
        ' Z comes from its JSON "Z" field, not from its geometry.
        For Each sLine In sMXLines
            Dim sCLASS As String = ExtractJSONfield("_CLASS", sLine)
            If sCLASS.StartsWith("MX") Then
                Dim sWKT As String = ExtractJSONfield("_GEOM", sLine)
                Dim dPT As New dPT3d(sWKT)
                Dim sZ As String = ExtractJSONfield("Z", sLine)
                dPT.Z = ToDouble(sZ)
                lsMXs.Add(dPT)
            End If

        Next


        Dim swJFL As New StreamWriter(sJFL)
        ' Lines whose class starts with MX, and lines with an empty geometry, pass through to the
        ' output unchanged.
        For Each sLine In s2DLines
            Dim sCLASS As String = ExtractJSONfield("_CLASS", sLine)

            ' A point with no MX within range is dropped. A line or polygon is dropped if even one
            ' of its vertices has no MX within range.
            If Not sCLASS.StartsWith("MX") Then
                Dim sWKT As String = ExtractJSONfield("_GEOM", sLine)

                If sWKT <> "" Then
                    If sWKT.StartsWith("POINT") Then
                        'find nearest MX
                        Dim dPTAsset As dPT3d = New dPT3d(sWKT)
                        Dim dPTMX As dPT3d = FindCLosestMXdot(lsMXs, dPTAsset)
                        If dPTMX IsNot Nothing Then
                            dPTAsset.Z = dPTMX.Z - dDepthOfAssetBelowSeaBed
                            sWKT = dPTAsset.asWKT
                            sLine = UpdateJSONfield("_GEOM", sWKT, sLine)
                        Else
                            'nomx nearby - filter out
                            sLine = ""
                        End If
                    Else
                        'line features - more easierr
                        Dim lsDots As New List(Of dPT3d)
                        Dim bClosed As Boolean = False
                        If sWKT.StartsWith("POLYGON") Then bClosed = True
                        WKTtoPTS(sWKT, lsDots)
                        For Each dPTAsset As dPT3d In lsDots
                            Dim dPTMX As dPT3d = FindCLosestMXdot(lsMXs, dPTAsset)
                            If dPTMX IsNot Nothing Then
                                'burry by the contant amount
                                dPTAsset.Z = dPTMX.Z - dDepthOfAssetBelowSeaBed
                            Else
                                'nomx nearby - filter out
                                sLine = ""
                            End If
                        Next
                        ' The loop may blank sLine part-way through, so the geometry is only
                        ' rewritten for lines that kept every vertex.
                        If sLine <> "" Then
                            sWKT = PolyLinetoWKT(lsDots, bClosed)
                            sLine = UpdateJSONfield("_GEOM", sWKT, sLine)
                        End If
                    End If
                End If
            End If

            If sLine <> "" Then swJFL.WriteLine(sLine)
        Next
        'bring in all the mxs

        For Each sLine In sMXLines
            Dim sCLASS As String = ExtractJSONfield("_CLASS", sLine)
            If sCLASS.StartsWith("MX") Then
                Dim sWKT As String = ExtractJSONfield("_GEOM", sLine)
                Dim dPT As New dPT3d(sWKT)
                Dim sZ As String = ExtractJSONfield("Z", sLine)
                dPT.Z = ToDouble(sZ)
                sWKT = dPT.asWKT
                sLine = UpdateJSONfield("_GEOM", sWKT, sLine)
                swJFL.WriteLine(sLine)
            End If

        Next
        swJFL.Close()


    End Sub

    ''' <summary>
    ''' Queries one company's features inside a square window around dPtCentre into s2DJFL. It
    ''' returns True only when the rebuild reports a positive result, so an empty window counts as
    ''' failure.
    ''' </summary>
    Private Function QueryWindowFromDB(sCompany As String, dPtCentre As dPT3d, dExtent As Double, sFeatures As String, sLocalRoot As String, s2DJFL As String) As Boolean

        Dim PG As New pelrito.clsJFLtoPostGIS
        Dim sPostGISServer As String
        Dim sQuery As String
        Dim sPostGISConnectionFile As String
        Dim nRes As Integer
        Dim sSQLGeom As String

        Dim sSRID As String = "27700"
        sPostGISConnectionFile = sLocalRoot & "\KportalHostedPostGIS.postgisconnection"
        sPostGISServer = sPostGISConnectionFile
        sSQLGeom = "ST_AsText(geom)"
        If sSRID <> "" Then
            sSQLGeom = "ST_AsText(ST_Transform(geom," & sSRID & "))"
        End If

        ' Envelope corners are minX,minY,maxX,maxY,SRID, each to three decimals. For example,
        ' centre (100,200) with extent 120 gives -20.000,80.000,220.000,320.000.
        Dim sWhere As String = (dPtCentre.X - dExtent).ToString("0.000") & "," & (dPtCentre.Y - dExtent).ToString("0.000") & "," & (dPtCentre.X + dExtent).ToString("0.000") & "," & (dPtCentre.Y + dExtent).ToString("0.000") & "," & sSRID
        sQuery = "Select foid," & sSQLGeom & ",featclass,json FROM <TABLE> WHERE company ='" & Replace(sCompany, "'", "''") & "'"
        sQuery &= " AND ST_SRID(geom)>0 AND ST_Contains (ST_MakeEnvelope (" & sWhere & "),ST_Transform(geom," & sSRID & "))"

        ' For "MX" the query is replaced entirely. The geometry is returned untransformed, the
        ' SRID is assigned with ST_SetSRID rather than transformed, and the JSON Z is returned as
        ' its own column for mk3DJFL to read.
        If sFeatures = "MX" Then
            sQuery = "Select foid,ST_AsText(geom),featclass,kglobal.jsonvalue(json,'Z') as z FROM <TABLE> WHERE company ='" & Replace(sCompany, "'", "''") & "'"
            sQuery &= " AND featclass='" & sFeatures & "' AND ST_Contains (ST_MakeEnvelope (" & sWhere & "),ST_SetSRID(geom," & sSRID & "))"
        End If


        nRes = RebuildJFLfrom3Tables(PG, sPostGISServer, sQuery, s2DJFL)
        If nRes <= 0 Then Return False
        Return True


    End Function


    ''' <summary>
    ''' Builds a 3D JFL for a fixed 240 by 240 window, 120 each side of the centre. The MX query
    ''' runs first, and the whole process stops if either query returns nothing, so mk3DJFL always
    ''' has both inputs.
    ''' </summary>
    Private Sub Generate3DJFL(sAccount As String, sLocalRoot As String, sFeatures As String)
        Dim sCompany As String = ReplaceFirst(sAccount, "K-", "")
        Dim dPtCentre As dPT3d = New dPT3d(563653.737, 198211.368, 50)
        Dim s2DJFL As String = sLocalRoot & "\temp\IIS.JFL"
        Dim sMXJFL As String = sLocalRoot & "\temp\IISmx.JFL"
        Dim s3DJFL As String = sLocalRoot & "\temp\IIS3D.JFL"

        AddProgress("Starting MX Query")
        If QueryWindowFromDB(sCompany, dPtCentre, 120, "MX", sLocalRoot, sMXJFL) = False Then Exit Sub
        AddProgress("Starting Asset Query")
        If QueryWindowFromDB(sCompany, dPtCentre, 120, sFeatures, sLocalRoot, s2DJFL) = False Then Exit Sub
        AddProgress("3Dising")
        mk3DJFL(s2DJFL, sMXJFL, s3DJFL)
    End Sub


    ''' <summary>
    ''' sError is not used. ConvertJFLtoSHP is responsible for any reporting.
    ''' </summary>
    Private Sub ConvertJFLtoSHP(sJFL As String, sSHPFolder As String)
        Dim js As New JFLtoSHP
        Dim sError As String = ""
        Directory.CreateDirectory(sSHPFolder)
        js.ConvertJFLtoSHP(sJFL, sSHPFolder, True)
    End Sub

    ''' <summary>
    ''' Zips every file in sSHPFolder whose name is sSingleClass followed by any extension, such as
    ''' the .shp and .dbf files of one class, into the zip's root. Any existing zip is deleted first
    ''' so no old entries remain.
    ''' </summary>
    Private Function ZipSingleSHP(sSHPFolder As String, sSingleClass As String, sFinalZIP As String) As String
        DeleteFile(sFinalZIP)
        Dim sSHPfiles As String() = Directory.GetFiles(sSHPFolder, sSingleClass & ".*")

        Dim zip As New Ionic.Zip.ZipFile(sFinalZIP)
        For Each sFile In sSHPfiles
            zip.AddFile(sFile, "")
        Next
        zip.Save()
        zip = Nothing

        Return sFinalZIP
    End Function

    ''' <summary>
    ''' Rewrites the JFL in place, turning each POLYGON geometry into a LINESTRING. Other lines are
    ''' copied unchanged.
    ''' </summary>
    Private Sub ConvertPolysToLineStrings(sTempJFL As String)
        Dim sTempJFLlist As String() = File.ReadAllLines(sTempJFL)
        Dim swTempJFL As New StreamWriter(sTempJFL)
        For Each sLine In sTempJFLlist
            Dim sWKT As String = ExtractJSONfield("_GEOM", sLine)
            If sWKT.StartsWith("POLYGON") Then
                Dim lsPts As New List(Of dPT3d)
                WKTtoPTS(sWKT, lsPts)
                'add first point to end to force closed line 
                lsPts.Add(lsPts.First)
                Dim sLS As String = PolyLinetoWKT(lsPts, False)
                sLine = UpdateJSONfield("_GEOM", sLS, sLine)
            End If

            swTempJFL.WriteLine(sLine)
        Next
        swTempJFL.Close()

    End Sub


    ''' <summary>
    ''' Converts a DXF to a JFL, then to shapefiles, and publishes only the CADLayer_Line class as
    ''' &lt;company&gt;-CADLayer_Line.ZIP in the portal download area. It returns False only when
    ''' the DXF conversion fails; later steps do not affect the result.
    ''' </summary>
    Private Function ConvertDXFtoImportableZippedSHP(sCompany As String, sUploadFolder As String, sDXF As String) As Boolean
        Dim sCompanyFolder As String = _sMasterConsoleDataFolder & "\" & sCompany & " K-matic"
        Dim sFormsFolder As String = sCompanyFolder & "\Forms"
        ' The forms folder setting is changed globally before conversion, so it stays pointed at
        ' this company after the method returns.
        SetConfigSetting("DESKTOPFORMSFOLDER", sFormsFolder)

        Dim sTempFolder As String = sCompanyFolder & "\Temp"
        ' The later steps read <DXF name>.JFL in the company Temp folder, so they depend on the
        ' conversion writing its output there under that name.
        Dim sTempJFL As String = sTempFolder & "\" & Path.GetFileNameWithoutExtension(sDXF) & ".JFL"
        If Not ConvertDXFToJFL(sDXF, sCompany, sTempFolder) Then Return False

        'polygons need to be rendered as linestirngs for the SHP conversion
        ConvertPolysToLineStrings(sTempJFL)


        Dim sPortalDownloadArea As String = GetConfigSetting("PORTALDOWNLOADAREA")
        If sPortalDownloadArea = "" Then sPortalDownloadArea = "E:\inetpub\wwwroot\Live\K-Portal\Downloads"

        'convert the linestrings to shp - but keep only the CADLayer_Line
        Dim sSHPfolder As String = sTempFolder & "\" & Path.GetFileNameWithoutExtension(sDXF)
        ' The shapefile folder is cleared first, so the zip cannot pick up files from an earlier
        ' DXF with the same name.
        ClearFolder(sSHPfolder)
        ConvertJFLtoSHP(sTempJFL, sSHPfolder)


        'zip the requested file with the correct name
        Dim sClassShortName As String = "CADLayer_Line"
        Dim sFinalZIP As String = sPortalDownloadArea & "\" & sCompany & "-" & sClassShortName & ".ZIP"
        ZipSingleSHP(sSHPfolder, sClassShortName, sFinalZIP)
        Return True
    End Function


    ''' <summary>
    ''' Processes every file in the upload folder by extension: DXF, CSV and XLSX are converted to
    ''' JFL, JFL is validated and copied, and ZIP is converted and prepared. All of these go to the
    ''' JFL queue, except DXFs for one named company, which become a zipped shapefile. A file is
    ''' renamed to a unique .bak* name only when its branch succeeds, so failures stay in place and
    ''' are retried on the next pass.
    ''' </summary>
    Private Sub ManualUpload(sAccount As String, sUploadFolder As String)
        Dim sCompany As String = ReplaceFirst(sAccount, "K-", "")

        If Not Directory.Exists(sUploadFolder) Then Exit Sub
        Dim sJFLQueueFolder As String = "C:\k-matic\Digitiser\JFLqueue"
        Dim sSourceCoordSys As String = GetConfigSettingMasterConsole(sCompany, "GPSPROJECTION")
        If sSourceCoordSys = "" Then sSourceCoordSys = "OSGB"

        Dim nRes As Integer = 0
        ' Lat/long is kept in shapefiles (setting 1) only when the company has USENORTHEASTING
        ' explicitly "false". Any other value, including empty, gives 0.
        If GetConfigSettingMasterConsole(sCompany, "USENORTHEASTING").ToLower = "false" Then nRes = 1

        SetConfigSetting("MAINTAINSHPLATLNG", nRes.ToString)


        ' Company-level CSV import settings are copied into the global settings because the
        ' converters below read them from there.
        Dim sCSVfeature As String = GetConfigSettingMasterConsole(sCompany, "IMPORTCSVFEATURE")
        SetConfigSetting("IMPORTCSVFEATURE", sCSVfeature)
        Dim sCSVOidfield As String = GetConfigSettingMasterConsole(sCompany, "IMPORTCSVFOIDFIELD")
        SetConfigSetting("IMPORTCSVFOIDFIELD", sCSVOidfield)


        Dim sUploadFiles As String() = Directory.GetFiles(sUploadFolder, "*.*")
        For Each sFile In sUploadFiles
            Dim newFileName As String = ""
            If Path.GetExtension(sFile).ToUpper = ".DXF" Then
                If sCompany.ToUpper = "NORRITOR" Then
                    'create a the pre-JFL - then convert to SHP and rezip - for customer loading into ArcGIS
                    If ConvertDXFtoImportableZippedSHP(sCompany, sUploadFolder, sFile) Then
                        newFileName = MkUnique(Path.ChangeExtension(sFile, ".bakDXF"))
                    End If
                Else
                    'create a the pre-JFL - then send to Digitiser\JFLqueue folder  for import to PostGIS
                    If ConvertDXFToJFL(sFile, sCompany, sJFLQueueFolder) Then newFileName = MkUnique(Path.ChangeExtension(sFile, ".bakDXF"))
                End If
            End If
            If Path.GetExtension(sFile).ToUpper = ".CSV" Then
                If ConvertCSVToJFL2(sFile, sCompany, sJFLQueueFolder) Then newFileName = MkUnique(Path.ChangeExtension(sFile, ".bakCSV"))
            End If
            If Path.GetExtension(sFile).ToUpper = ".XLSX" Then
                If ConvertRepairXLSToJFL2(sFile, sCompany, sJFLQueueFolder) Then newFileName = MkUnique(Path.ChangeExtension(sFile, ".bakXLSX"))
            End If


            'for .JFL we need to check the .JFL has the correct account-id in all the lines - replace if necessary
            If Path.GetExtension(sFile).ToUpper = ".JFL" Then
                ValidateCompanyHeader(sFile, sCompany)
                CopyFile(sFile, sJFLQueueFolder & "\" & Path.GetFileName(sFile))
                newFileName = MkUnique(Path.ChangeExtension(sFile, ".bakJFL"))
            End If

            'for .ZIP
            If Path.GetExtension(sFile).ToUpper = ".ZIP" Then
                ' The ZIP is converted into a .tmp file in the queue and then prepared into a .JFL
                ' of the same base name. The .tmp file is deleted whether or not preparation
                ' succeeds.
                Dim sTempName As String = sJFLQueueFolder & "\" & Path.GetFileNameWithoutExtension(sFile) & ".tmp"
                Dim sRenamedName As String = sJFLQueueFolder & "\" & Path.GetFileNameWithoutExtension(sFile) & ".JFL"
                Dim bCheckDups As Boolean = True
                ' don't check dups of scheduled loads
                If sCompany.StartsWith("HE-") And Path.GetFileName(sTempName).Contains("MLDefect") Then bCheckDups = False
                Dim sZipError As String = ""
                ConvertZIPToJFL(sFile, sTempName, sZipError, sCompany)
                If PrepareJFLForImport(sTempName, sCompany, sRenamedName) = True Then
                    newFileName = MkUnique(Path.ChangeExtension(sFile, ".bakZIP"))
                End If
                DeleteFile(sTempName)
            End If

            ' Files with extensions not handled above keep an empty newFileName and are left
            ' untouched.
            If newFileName <> "" Then RenameFile(sFile, newFileName)
        Next

    End Sub


    Private Function UnzipSingleCorrectedReports(sZIP As String, sFoder As String) As Boolean
        Return UnZipFolder(sZIP, sFoder)
    End Function

    ''' <summary>
    ''' Extracts every ZIP in the upload folder into TransferQueue\Exports under sLocalRoot. Only
    ''' ZIPs that extract without error are renamed to .bakZIP.
    ''' </summary>
    Private Sub ManualUploadOfCorrectedReports(sAccount As String, sUploadFolder As String, sLocalRoot As String)
        Dim sCompany As String = ReplaceFirst(sAccount, "K-", "")

        If Not Directory.Exists(sUploadFolder) Then Exit Sub
        Dim sUploadFiles As String() = Directory.GetFiles(sUploadFolder, "*.ZIP")
        For Each sFile In sUploadFiles
            Dim newFileName As String = ""
            'for .ZIP
            If UnzipSingleCorrectedReports(sFile, sLocalRoot & "\TransferQueue\Exports") Then
                newFileName = MkUnique(Path.ChangeExtension(sFile, ".bakZIP"))
            End If
            If newFileName <> "" Then RenameFile(sFile, newFileName)
        Next
    End Sub


    ''' <summary>
    ''' Decides whether an archive needs extracting again. Archives last written before the fixed
    ''' cut-off always count as up to date. Newer ones count as up to date only if the marker file
    ''' exists and was written after the archive.
    ''' </summary>
    Private Function isMRKUpToDate(sLAS As String, sMRK As String) As Boolean
        Dim fiLas As New FileInfo(sLAS)
        Dim dtCutOff As New DateTime(2017, 4, 1)
        If fiLas.LastWriteTime < dtCutOff Then Return True
        If File.Exists(sMRK) = False Then Return False
        Dim fiMrk As New FileInfo(sMRK)
        If fiMrk.LastWriteTime > fiLas.LastWriteTime Then Return True
        Return False
    End Function


    ''' <summary>
    ''' Extracts a zip into sTargetFolder, overwriting existing files. A failing entry is reported
    ''' and skipped while the rest continue, and the result becomes False. A missing file or an
    ''' unreadable archive also returns False.
    ''' </summary>
    Private Function UnZipFolder(sZIP As String, sTargetFolder As String) As Boolean
        Dim zipFile As Ionic.Zip.ZipFile
        Dim entry As Ionic.Zip.ZipEntry
        Dim zipprogress As Integer
        Dim sWritePath As String
        Dim sFileName As String
        Dim sDirectory As String

        'Assume it worked
        UnZipFolder = True

        If Not File.Exists(sZIP) Then
            UnZipFolder = False
            Exit Function
        End If


        AddProgress("Unpacking Zip: " & Path.GetFileName(sZIP))
        AddProgress("Unpacking Target:" & sTargetFolder)

        Try

            zipFile = New Ionic.Zip.ZipFile(sZIP)

            zipprogress = 0
            For Each entry In zipFile.Entries
                Try
                    sFileName = entry.FileName
                    sWritePath = sTargetFolder & "\" & sFileName
                    ' Entries whose path lands outside the target folder are turned into the
                    ' per-entry error, so they are skipped and make the result False.
                    If Not IsInsideFolder(sTargetFolder, sWritePath) Then Throw New IOException("Outside the target folder")
                    sDirectory = Path.GetDirectoryName(sWritePath)
                    Directory.CreateDirectory(sDirectory)
                    entry.Extract(sTargetFolder, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                Catch
                    ShowError("Problem extracting Photo:" & entry.FileName.ToUpper)
                    UnZipFolder = False
                End Try

            Next
            zipFile.Dispose()
            zipFile = Nothing

        Catch
            ShowError("Invalid ZIP Package:" & sZIP)
            UnZipFolder = False
            Exit Function
        End Try


    End Function

    ''' <summary>
    ''' Walks sFolder depth-first, recreating its subfolder structure under sTargetFolder.
    ''' Subfolders are handled before the current folder's own zips.
    ''' </summary>
    Private Sub FindAZipFile(sFolder As String, sTargetFolder As String)
        Dim sFolders As String()
        Dim sFolder2 As String
        Dim sFolderName As String
        Dim sZIPs As String()
        Dim sZIP As String
        Dim sMRK As String

        If Not Directory.Exists(sFolder) Then Exit Sub

        '###recursive subdir call
        sFolders = Directory.GetDirectories(sFolder)
        For Each sFolder2 In sFolders
            sFolderName = Path.GetFileName(sFolder2)
            FindAZipFile(sFolder & "\" & sFolderName, sTargetFolder & "\" & sFolderName)
        Next

        sZIPs = Directory.GetFiles(sFolder, "*.zip")
        For Each sZIP In sZIPs
            sMRK = Path.ChangeExtension(sZIP, ".mrk")
            If Not isMRKUpToDate(sZIP, sMRK) Then
                ' The marker is written only after a fully successful extraction. A partly failed
                ' zip has no marker and is retried on the next run.
                If UnZipFolder(sZIP, sTargetFolder) Then File.WriteAllText(sMRK, "Converted at " & StandardDate(DateTime.Now, True))
            End If
        Next

    End Sub


    Private Sub SearchAndUnZip(sSource As String, sTarget As String)
        FindAZipFile(sSource, sTarget)
    End Sub

    Private Function PerformBackgroundMapQueryToJFL(sCompany As String, sClass As String, squerySQL As String, sQueryJFL As String) As Integer
        Dim PG As New pelrito.clsJFLtoPostGIS
        Dim sPostGISConnectionFile As String
        sPostGISConnectionFile = GetMyMasterConsoleRootFolder(sCompany) & "\KportalHostedPostGIS.postgisconnection"
        Return PG.RebuildJFLfromPostGISDBquery(sPostGISConnectionFile, "", sClass, squerySQL, sQueryJFL)
    End Function

    ''' <summary>
    ''' Runs the external background app on the JFL with the command line "GO|&lt;jfl&gt;|&lt;jfl
    ''' folder&gt;\Map". It returns the expected &lt;name&gt;.GRP path in that Map folder, or "" if
    ''' the file is not there when the launch call returns.
    ''' </summary>
    Private Function PerformJFLtoBkgnd(sQueryJFL As String) As String

        Dim sBkgndApp As String = getAppPath() & "\BkgndApp64\pelritoBKGND64.exe"
        If Not File.Exists(sBkgndApp) Then Return False
        Dim sFolder As String = Path.GetDirectoryName(sQueryJFL) & "\Map"

        Dim sQueueLine As String = "GO|" & sQueryJFL & "|" & sFolder
        StartNewApp(sBkgndApp, sQueueLine, True, False, False)

        Dim sGRP As String = sFolder & "\" & Path.GetFileNameWithoutExtension(sQueryJFL) & ".GRP"
        If Not File.Exists(sGRP) Then Return ""
        Return sGRP
    End Function

    ''' <summary>
    ''' Handles BKGNDPUBLISH tasks: query to JFL, copy into a per-class temp folder, run the
    ''' background app, zip the result, and upload it to /GlobalSync. Any failed step returns False.
    ''' Tasks of any other kind return True without doing anything.
    ''' </summary>
    Private Function ProcessSingleTask(sTaskContents As String) As Boolean
        If sTaskContents.StartsWith("BKGNDPUBLISH") Then
            ' Line breaks become "~" so the task text can be split like a record. The command is
            ' field 0, followed by company, class and SQL in fields 1 to 3.
            sTaskContents = sTaskContents.Replace(Environment.NewLine, "~")
            Dim sCompany As String = getCSVField(1, sTaskContents, "~").Trim
            Dim sClass As String = getCSVField(2, sTaskContents, "~").Trim
            Dim squerySQL As String = getCSVField(3, sTaskContents, "~").Trim
            Dim sQueryJFL As String = GetMyMasterConsoleRootFolder(sCompany) & "\temp\ExternalQuery.JFL"
            Dim nRes As Integer = PerformBackgroundMapQueryToJFL(sCompany, sClass, squerySQL, sQueryJFL)
            If nRes < 0 Then Return False
            If Not File.Exists(sQueryJFL) Then Return False

            ' The query output is copied to <class>\<class>.JFL so the .GRP produced from it is
            ' named after the class.
            Dim sTmpJFL As String = GetMyMasterConsoleRootFolder(sCompany) & "\temp\" & sClass & "\" & sClass & ".JFL"
            Directory.CreateDirectory(Path.GetDirectoryName(sTmpJFL))
            CopyFile(sQueryJFL, sTmpJFL)


            Dim sGRP As String = PerformJFLtoBkgnd(sTmpJFL)
            If Not File.Exists(sGRP) Then Return False
            Dim sZIP As String = ZipFolder(sGRP, "*.*")
            If Not File.Exists(sZIP) Then Return False

            nRes = UploadSingleFile("K-" & sCompany, sZIP, "/GlobalSync")
            If nRes <= 0 Then Return False

            Return True

        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Runs each .TSK file in the Tasks folder, then deletes it whatever the outcome, so every task
    ''' is attempted exactly once.
    ''' </summary>
    Private Sub ProcessWindowsScheduledTasks()
        Dim sTaskFolder As String = GetMyDaldarixFolder() & "\Tasks"
        If Not Directory.Exists(sTaskFolder) Then Exit Sub
        Dim sTasks As String() = Directory.GetFiles(sTaskFolder, "*.TSK")
        For Each sTaskFile In sTasks
            Dim sTaskContents As String = File.ReadAllText(sTaskFile)
            PerformSingleAction(sTaskContents)
            DeleteFile(sTaskFile)
        Next
    End Sub

    ''' <summary>
    ''' Swaps the first two coordinates of a POINT in CSV field 6 and rewrites them to seven
    ''' decimals, with Z to three. For example, POINT (1.5 52.1 0) becomes POINT(52.1000000
    ''' 1.5000000 0.000). Non-point geometries are returned unchanged.
    ''' </summary>
    Private Function FixGeomOrder(sLine As String) As String
        Dim sWKT As String = getCSVField(6, sLine, ",")
        If Not sWKT.StartsWith("POINT") Then Return sLine
        Dim pt As New dPT3d(sWKT.Replace("POINT (", "POINT("))
        Dim sNewWKT As String = "POINT(" & pt.Y.ToString("0.0000000") & " " & pt.X.ToString("0.0000000") & " " & pt.Z.ToString("0.000") & ")"
        sLine = sLine.Replace(sWKT, sNewWKT)
        Return sLine

    End Function

    ''' <summary>
    ''' Splits a CSV into one .pcsv file per value of field 2, named &lt;value&gt;~&lt;csv
    ''' name&gt;.pcsv. Each file starts with the first row as its header, renamed to
    ''' _FOID/_CLASS/_GEOM. The source is then renamed to a unique .bak so it is not split again.
    ''' </summary>
    Private Sub ProcessAPICSV(sCSV As String)
        Dim sLines As String() = File.ReadAllLines(sCSV)
        Dim sHEADER As String = ""
        For Each sLine In sLines
            If sHEADER = "" Then
                sHEADER = sLine
                'header row
                sHEADER = sHEADER.Replace("foid", "_FOID")
                sHEADER = sHEADER.Replace("featclass", "_CLASS")
                sHEADER = sHEADER.Replace("geom", "_GEOM")
            Else
                Dim sFeatClass As String = getCSVField(2, sLine, ",")
                If sFeatClass <> "" Then
                    Dim sPCSV As String = Path.GetDirectoryName(sCSV) & "\" & sFeatClass & "~" & Path.GetFileNameWithoutExtension(sCSV) & ".pcsv"
                    ' The header is written only when the .pcsv file does not exist yet. A file
                    ' left from an earlier run is appended to without a second header.
                    If Not File.Exists(sPCSV) Then AppendToFile(sPCSV, sHEADER)
                    sLine = FixGeomOrder(sLine)
                    AppendToFile(sPCSV, sLine)
                End If
            End If

        Next
        Dim sBAK As String = MkUnique(Path.ChangeExtension(sCSV, ".bak"))
        RenameFile(sCSV, sBAK)

    End Sub

    ''' <summary>
    ''' Splits the assignment CSVs, then converts every .pcsv in the folder, including any left from
    ''' earlier runs. The part of each name before "~" picks the outbox subfolder, and the part
    ''' after it names the JFL. For example, ClassA~jobs.pcsv becomes Outbox\ClassA\jobs.JFL.
    ''' </summary>
    Private Sub PerformCSVAssignment(sAccount As String, sRootFolder As String)
        Dim sCompany As String = ReplaceFirst(sAccount, "K-", "")

        Dim sAssignmentsFolder As String = sRootFolder & "\Assignments"
        If Not Directory.Exists(sAssignmentsFolder) Then Exit Sub
        Dim sAssignCSVs As String() = Directory.GetFiles(sAssignmentsFolder, "*.csv")
        For Each sCSV In sAssignCSVs
            ProcessAPICSV(sCSV)
        Next

        Dim sOutboxFolder As String = sRootFolder & "\TransferQueue\Outbox"


        Dim sPCSVs As String() = Directory.GetFiles(sAssignmentsFolder, "*.pcsv")
        Dim nCount As Integer = 0
        For Each sPCSV In sPCSVs
            Dim sTmp As String = Path.GetFileNameWithoutExtension(sPCSV)
            Dim sSurveyor As String = getCSVField(0, sTmp, "~")
            Dim sJob As String = getCSVField(1, sTmp, "~")

            Dim sSurveyorFolderOUT As String = sOutboxFolder & "\" & sSurveyor
            Directory.CreateDirectory(sSurveyorFolderOUT)

            Dim sOutJFL As String = sSurveyorFolderOUT & "\" & Path.GetFileNameWithoutExtension(sJob) & ".JFL"

            ConvertCSVToJFL(sPCSV, sOutJFL, sCompany)
            DeleteFile(sPCSV)
            nCount += 1
        Next
        ' The outbox is uploaded only when at least one .pcsv was converted in this call.
        If nCount > 0 Then UploadOutbox(sAccount, sOutboxFolder)
    End Sub

    ''' <summary>
    ''' Extracts each zip in the folder into a sibling folder named after the zip, cut at the first
    ''' "~". For example, ...\site~01.zip goes to ...\site, so numbered parts share one folder. A
    ''' successful zip is renamed to .delme; a failed one is left for retry.
    ''' </summary>
    Private Sub UnZipSinglePointCloud(sPCFolder As String)

        Dim sZIPs As String() = Directory.GetFiles(sPCFolder, "*.zip")
        Dim zipcount As Integer = 0
        For Each sZIP In sZIPs
            Dim sTarget As String = Path.GetDirectoryName(sZIP) & "\" & Path.GetFileNameWithoutExtension(sZIP)
            If sTarget.Contains("~") Then sTarget = getCSVField(0, sTarget, "~")

            ' Progress is shown before the counter is incremented, so the first of three zips
            ' shows "0/3".
            AddProgress(zipcount.ToString & "/" & sZIPs.Count.ToString)

            Directory.CreateDirectory(sTarget)
            If UnZipFolder(sZIP, sTarget) Then
                AddProgress("archiving OK")
                pauseForSecs(2)
                RenameFile(sZIP, Path.ChangeExtension(sZIP, ".delme"))
            Else
                AddProgress("failed")
            End If

            zipcount += 1
        Next

    End Sub


End Class
