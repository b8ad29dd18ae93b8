Imports synoTec
Imports Rebex.Net
Imports fenveNia
Imports Rebex.Mail
Imports Newtonsoft.Json

Imports System.IO

Imports System.Data.SqlClient
Imports Rebex.Net.Sftp.Client
Imports pelritoJFLtoIceDOCX


Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Each branch handles one field name, matched case-insensitively, and returns as soon as it
    ''' has a value; any branch that finds nothing falls through to the final Return sOrig, so
    ''' unlisted fields and unresolved cases keep the imported value unchanged.
    ''' </summary>
    Private Function ValidateData(sFieldName As String, sLine As String, sOrig As String)

        'feeds data from the imported JSON into certain fields to allow more standardisation of imported data

        If sFieldName.ToLower = "network" And sOrig = "" Then
            ' The network is only derived when the record left it blank; sec_name is tried first
            ' and route is the fallback.
            Dim s As String = ExtractJSONfield("sec_name", sLine).ToUpper

            If s = "" Then
                s = ExtractJSONfield("route", sLine).ToUpper
            End If

            If s <> "" Then

                ' Only the first space-separated token is kept, and slip and direction markers are
                ' then stripped from it. For example, "M25 SLIP" gives "M25", and "A14EB" gives
                ' "A14".
                s = getCSVField(0, s, " ")
                s = s.Replace("SLIPS", "")
                s = s.Replace("SLIP", "")
                ' SLIPS is removed before SLIP so the plural does not leave a stray S behind.
                s = s.Replace("EB", "").Replace("WB", "").Replace("NB", "").Replace("SB", "")

            End If

            If s <> "" Then
                Return s
            End If

            ' If no network could be taken from sec_name or route, the job name's prefix is tried.
            ' A job name starting with A1 or A4 yields that road, and otherwise the blank original
            ' is returned at the end.
            Dim sNetwork As String = ""
            Dim sJobName As String = ExtractJSONfield("jobname", sLine).ToUpper

            If sJobName.StartsWith("A1") Then
                sNetwork = "A1"
            End If

            If sJobName.StartsWith("A4") Then
                sNetwork = "A4"
            End If

            If sNetwork <> "" Then
                Return sNetwork
            End If


        End If

        ' Unlike the other fields, direction is inspected even when sOrig already holds a value,
        ' so abbreviations such as "NB" in the imported value are expanded to full words.
        If sFieldName.ToLower = "direction" Then

            Dim sDirection As String = ""

            ' The checks run in the order NB, SB, EB, WB and do not stop at the first match, so
            ' the last one that matches wins. "NB WB" becomes Westbound.
            If sOrig.Contains("NB") Then
                sDirection = "Northbound"
            End If
            If sOrig.Contains("SB") Then
                sDirection = "Southbound"
            End If
            If sOrig.Contains("EB") Then
                sDirection = "Eastbound"
            End If
            If sOrig.Contains("WB") Then
                sDirection = "Westbound"
            End If

            If sDirection <> "" Or sDirection.Contains("bound") Then
                Return sDirection
            End If

            ' If the original value held no direction code, the same scan is repeated on sec_name,
            ' or on route when sec_name is empty.
            Dim s As String = ExtractJSONfield("sec_name", sLine).ToUpper
            If s = "" Then
                s = ExtractJSONfield("route", sLine).ToUpper
            End If

            If s <> "" Then
                'search for road properties
                If s.Contains("NB") Then
                    sDirection = "Northbound"
                End If
                If s.Contains("SB") Then
                    sDirection = "Southbound"
                End If
                If s.Contains("EB") Then
                    sDirection = "Eastbound"
                End If
                If s.Contains("WB") Then
                    sDirection = "Westbound"
                End If
            End If


            If sDirection <> "" Then
                Return sDirection
            End If

        End If




        ' A blank carriage type always gets a value. It is Slip when sec_name mentions SLIP and
        ' Main Line otherwise, and route is not consulted here.
        If sFieldName.ToLower = "carriagetype" And sOrig = "" Then

            Dim sPossibleCarriage As String = "Main Line"
            Dim s As String = ExtractJSONfield("sec_name", sLine).ToUpper

            If s.Contains("SLIP") Then
                sPossibleCarriage = "Slip"
            End If
            Return sPossibleCarriage
        End If

        If sFieldName.ToLower = "mountingtype" And sOrig = "" Then

            Dim sMountingType As String = ""
            Dim sMountfield As String = ExtractJSONfield("COLUMN_HEIGHT", sLine).ToUpper

            ' A numeric column height above zero means a post. A height text starting with CEI
            ' overrides that because it is tested second.
            If ToDouble(sMountfield) > 0 Then
                sMountingType = "Post"
            End If

            If sMountfield.StartsWith("CEI") Then
                sMountingType = "Ceiling mounted light"
            End If

            If sMountingType <> "" Then
                Return sMountingType
            End If
        End If

        If sFieldName.ToLower = "column_height" Then

            Dim sMinimumHeight As String = ""

            ' A ceiling-mounted entry has no meaningful column height, so its value becomes NA.
            ' Any other value, including blank, passes through unchanged.
            If sOrig.StartsWith("CEI") Then
                sMinimumHeight = "NA"
            End If

            If sMinimumHeight <> "" Then
                Return sMinimumHeight
            End If

        End If

        Return sOrig

    End Function

    ''' <summary>
    ''' Builds one CSV data row from the dictionary values in enumeration order, and
    ''' DicToStringHeader builds the matching header from the keys of the same dictionary. Every
    ''' value is followed by a comma, so the row ends with a trailing comma.
    ''' </summary>
    Private Function DicToString(myDic As Dictionary(Of String, String)) As String

        Dim sReturn As String = ""

        For Each kvp As KeyValuePair(Of String, String) In myDic
            Dim sMyString As String = kvp.Value
            ' A value containing a comma is wrapped in double quotes so it stays a single column.
            If sMyString.Contains(",") Then
                sMyString = Chr(34) & sMyString & Chr(34)
            End If
            sReturn = sReturn & sMyString & ","

        Next

        Return sReturn

    End Function


    ''' <summary>
    ''' Keys are written unquoted, each followed by a comma, so the header has the same trailing
    ''' comma as the data rows.
    ''' </summary>
    Private Function DicToStringHeader(myDic As Dictionary(Of String, String)) As String
        Dim sReturn As String = ""

        For Each kvp As KeyValuePair(Of String, String) In myDic
            sReturn = sReturn & kvp.Key & ","
        Next

        Return sReturn

    End Function

    ''' <summary>
    ''' Rewrites the file with sHeader as its new first line, followed by the previous contents.
    ''' </summary>
    Private Sub InsertFileFirstLine(sExportFile As String, sHeader As String)

        ' The whole file is read into memory before the writer opens it, because opening a
        ' StreamWriter on the path truncates the file.
        Dim sAllLines As String() = File.ReadAllLines(sExportFile)
        Dim xWriter As New System.IO.StreamWriter(sExportFile)
        xWriter.WriteLine(sHeader)
        For Each sLine In sAllLines
            xWriter.WriteLine(sLine)
        Next
        xWriter.Close()

    End Sub

    ''' <summary>
    ''' Reduces very large WKT geometries so they fit in a CSV cell. Shapes with fewer than 128
    ''' vertices are returned exactly as given.
    ''' </summary>
    Private Function QuickSimpifyGeomWKT(sGEOM As String) As String

        Dim lPTS As New List(Of dPT3d)
        WKTtoPTS(sGEOM, lPTS)

        Dim iMaxVertices As Integer = 128
        If lPTS.Count < iMaxVertices Then
            Return sGEOM
        End If

        Dim bIsClosed As Boolean = False
        ' Only POLYGON text is treated as a closed ring. Every other geometry type is simplified
        ' and written back as an open line.
        If sGEOM.StartsWith("POLYGON") Then
            bIsClosed = True
        End If

        Dim xCust As New clsCustomisations

        ' The simplification tolerance of 0.1 is in the geometry's own coordinate units.
        Dim lPTS2 As List(Of dPT3d) = xCust.SimplifyGeom(lPTS, 0.1, bIsClosed)
        Return PolyLinetoWKT(lPTS2, bIsClosed)
    End Function

    ''' <summary>
    ''' Writes one CSV per feature class found in the JFL into the JFL's folder. Form-defined fields
    ''' come first, then a marker column, then any extra JSON fields seen in that class's records.
    ''' </summary>
    Private Function GenertateCleasingReport(sAccount As String, sSourceJFL As String)

        Dim sShortAcct As String = ReplaceFirst(sAccount, "K-", "")
        Dim sAllLines As String() = File.ReadAllLines(sSourceJFL)
        Dim sMyFolder As String = Path.GetDirectoryName(sSourceJFL)
        ' Old CSVs are deleted first, so the folder only holds files from this run. A class that
        ' is skipped or no longer present leaves no stale file behind.
        DeleteFiles(sMyFolder, "*.CSV")

        Dim xHelper As New ExportHelper
        Dim lClasses As List(Of ExportHelper.ClassSummaryType) = xHelper.ExtractClassList(sSourceJFL)

        For Each xClassType As ExportHelper.ClassSummaryType In lClasses

            Dim lUnusedKeys As New List(Of String)

            Dim sCSVFilename As String = sMyFolder & "\" & xClassType.sClass & ".CSV"
            ' The form definition path is built from the account name without its leading "K-", so
            ' "K-ABC" looks under "ABC K-matic\Forms".
            Dim sFormDef As String = _sMasterConsoleDataFolder & "\" & sShortAcct & " K-matic\Forms\" & xClassType.sClass & ".JSN"

            ' GeneralDefect records get no CSV.
            If xClassType.sClass = "GeneralDefect" Then
                Continue For
            End If

            Dim swCSV As New System.IO.StreamWriter(sCSVFilename)

            Dim lFormFields As List(Of ExportHelper.FieldDefEntry)
            If System.IO.File.Exists(sFormDef) Then
                lFormFields = ReadFormDefinition(sFormDef)
            Else
                lFormFields = New List(Of ExportHelper.FieldDefEntry)
            End If

            Dim sHEader As String = ""

            For Each sLine In sAllLines

                ' Every line of the JFL is scanned once per class, so the work grows with the
                ' number of classes times the number of lines.
                Dim _CLASS As String = ExtractJSONfield("_CLASS", sLine)
                If _CLASS = xClassType.sClass Then

                    Dim myCSVDic As New Dictionary(Of String, String)
                    Dim sData As String = ""

                    Dim _FOID As String = ExtractJSONfield("_FOID", sLine)
                    Dim _GEOM As String = ExtractJSONfield("_GEOM", sLine)

                    ' Only geometries longer than 4096 characters are passed to the simplifier,
                    ' and that routine also leaves shapes under 128 vertices untouched.
                    If _GEOM.Length > 4096 Then
                        _GEOM = QuickSimpifyGeomWKT(_GEOM)
                    End If

                    myCSVDic.Add("_CLASS", _CLASS)
                    myCSVDic.Add("_FOID", _FOID)
                    myCSVDic.Add("_GEOM", _GEOM)

                    For Each fd As ExportHelper.FieldDefEntry In lFormFields
                        Dim sTarget As String = ExtractJSONfield(fd.sFieldName, sLine)
                        ' Any value containing PointInPolygon is blanked rather than exported.
                        If sTarget.Contains("PointInPolygon") Then
                            sTarget = ""
                        End If

                        sTarget = ValidateData(fd.sFieldName, sLine, sTarget)


                        ' If a form lists the same field twice, or names _CLASS, _FOID or _GEOM,
                        ' only the first value is kept, which prevents a duplicate-key exception
                        ' from Add.
                        If myCSVDic.ContainsKey(fd.sFieldName) = False Then
                            myCSVDic.Add(fd.sFieldName, sTarget)
                        End If


                    Next

                    'these fields have not been used so add them at the end of the CSV
                    myCSVDic.Add("----DATA WILL BE IGNORED FROM HERE---", "-------------------")


                    'the ignored data - if any of these fields appear in any of the objects in a form, add these columns tot he END of the CSV

                    Dim lFieldNames As List(Of String) = ExtractJSONFieldNames(sLine)

                    ' The llgeom field is never exported.
                    For Each sF As String In lFieldNames
                        If sF = "llgeom" Then Continue For

                        ' lUnusedKeys lives outside the record loop and only grows. Once a field
                        ' appears in any record of this class, every later row carries a column
                        ' for it, blank if that row lacks it.
                        If lUnusedKeys.Contains(sF) = False And myCSVDic.ContainsKey(sF) = False Then
                            lUnusedKeys.Add(sF)

                        End If
                    Next

                    ' The unused keys are added after the marker, which keeps them to the right of
                    ' the form fields.
                    For Each sF As String In lUnusedKeys
                        Dim sTarget As String = ExtractJSONfield(sF, sLine)
                        If sTarget.Contains("PointInPolygon") Then
                            sTarget = ""
                        End If

                        myCSVDic.Add(sF, sTarget)
                    Next


                    Dim sThisLine As String = DicToString(myCSVDic)
                    ' The header is rebuilt for every row, so the one inserted at the top is the
                    ' header of the last row written. That row has the widest set of trailing
                    ' columns because lUnusedKeys only grows.
                    sHEader = DicToStringHeader(myCSVDic)

                    swCSV.WriteLine(sThisLine)

                End If

            Next

            swCSV.Close()
            ' The writer has to be closed before the header is inserted, because
            ' InsertFileFirstLine reads and rewrites the same file. A class with no matching lines
            ' gets an empty first line.
            InsertFileFirstLine(sCSVFilename, sHEader)

        Next
    End Function

    ''' <summary>
    ''' Returns False whenever there is nothing to publish or a step fails, and True once conversion
    ''' (and upload, unless publish-only) has run.
    ''' </summary>
    Private Function PublishToCarto(sHostedAccount As String, sRoot As String, sCompanyList As String, sTable As String)
        Dim xKConv As New pelrito.clsJFLtoPostGIS

        Dim sTempFolder As String = sRoot

        ' When a local k-matic folder exists, temporary and staging files are redirected there.
        ' The PrevCount.cached file still lives under sRoot.
        If System.IO.Directory.Exists("c:\k-maticLOCAL") Then
            sTempFolder = sTempFolder.Replace("C:\k-matic", "C:\k-maticLOCAL")
        End If

        System.IO.Directory.CreateDirectory(sTempFolder & "\Temp")
        Dim sJFL As String = sTempFolder & "\Temp\MXTrial.JFL"
        Dim sExports As String = sTempFolder & "\StageingArea"

        ' sCompanyList arrives as a quoted SQL list such as 'ABC', and trimming the quotes gives
        ' the company ID. A list that is really a featclass filter takes its ID from the hosted
        ' account instead.
        Dim sCompanyID As String = sCompanyList.Trim(Chr(39))
        If sCompanyList.StartsWith("featclass") Then
            sCompanyID = sHostedAccount.Replace("K-", "")
        End If


        Dim sPreCountCache As String = sRoot & "\PrevCount.cached"
        Dim iLastCount As Integer = 0
        If System.IO.File.Exists(sPreCountCache) Then
            iLastCount = ToInt(ReadCompleteFile(sPreCountCache))
        End If

        Dim sPublishOnly As String = GetConfigSettingMasterConsole(sCompanyID, "PUBLISHONLY")

        Dim sProjection As String = GetConfigSettingMasterConsole(sCompanyID, "GPSPROJECTION")
        ' The projection comes from the master console setting, then the mini config setting, and
        ' finally defaults to OSGB.
        If sProjection = "" Then
            sProjection = GetMiniConfigSetting(sCompanyList.Trim(Chr(39)), "GPSPROJECTION")
        End If
        If sProjection = "" Then
            sProjection = "OSGB"
        End If

        Dim sPublishProject As String = GetConfigSettingMasterConsole(sCompanyID, "PUBLISHPROJECT")
        Dim sToken As String = GetConfigSettingMasterConsole(sCompanyID, "COMPANYTOKEN")

        Dim sRemoteTable As String = GetDirectConnectionSetting(sCompanyID, sTable, "SOURCETABLE")

        Dim sConnectionSchema As String = sRoot & "\KportalHostedPostGIS.postgisconnection"

        ' With no SOURCETABLE direct-connection setting, the data is read from the shared table
        ' filtered by company. Otherwise the else branch handles it.
        If sRemoteTable = "" Then

            ' sCompanyList is placed straight inside IN(...), so it must already be a
            ' comma-separated list of quoted values.
            Dim sCountQuery As String = "SELECT count(*) FROM " & sTable & " WHERE company in(" & sCompanyList & ")"

            If sCompanyList.StartsWith("featclass") Then
                sCountQuery = "SELECT count(*) FROM " & sTable & " WHERE " & sCompanyList
                If sPublishOnly <> "" Then
                    sCountQuery = sCountQuery & " AND company=" & Chr(39) & sCompanyID & Chr(39)
                End If
            End If


            ' The row count acts as a cheap change check before the full export. -1 is treated as
            ' a failed query.
            Dim iCountResult As Integer = xKConv.SimpleQuery(sConnectionSchema, sTable, sCountQuery)

            If iCountResult = -1 Then
                Return False
            End If

            ' If the count equals the one cached from the last successful publish, the run stops
            ' early. This means edits that leave the row count the same are not picked up here.
            If iCountResult = iLastCount Then
                AddProgress("No Change - Skipping Query")
                Return False
            End If

            AddProgress(" Starting Query:" & iCountResult & "records")

            Dim sQuery As String = "SELECT foid,ST_AsText(geom),featclass,company,fielduser,jobname,project,json,inspectjson FROM " & sTable & " WHERE company in(" & sCompanyList & ")"
            If sCompanyList.StartsWith("featclass") Then
                sQuery = "SELECT foid,ST_AsText(geom),featclass,company,fielduser,jobname,project,json,inspectjson FROM " & sTable & " WHERE " & sCompanyList & "ORDER BY gid"
                If sPublishOnly <> "" Then
                    sQuery = sQuery.Replace("WHERE", "WHERE company=" & Chr(39) & sCompanyID & Chr(39) & " AND")
                End If
            End If


            If xKConv.RebuildJFLfromPostGISDBquery(sConnectionSchema, sTable, "MXTrial", sQuery, sJFL) < 0 Then
                Return False
            End If

            RemoveShit(sJFL)
            ' A zero count is never cached, so an empty result keeps the previous count and is
            ' retried on the next run.
            If iCountResult > 0 Then
                WriteCompleteFile(sPreCountCache, iCountResult.ToString)
            End If

        Else

            'if its managed then  use the postgis table thats currently being edited
            Dim sFoidDesingator As String = GetDirectConnectionSetting(sCompanyID, sTable, "SOURCEFOID")
            Dim sGeomDesingator As String = GetDirectConnectionSetting(sCompanyID, sTable, "SOURCEGEOMETRY")

            'remote shema doesnt neeed to be CSRFA
            Dim sRemoteSchema As String = sTable

            Dim sQuery = "Select " & sFoidDesingator & ",ST_AsText(" & sGeomDesingator & "),* FROM " & sRemoteTable

            RemoveShit(sJFL)

        End If

        ' A second change check on the rebuilt JFL file stops the run when its content has not
        ' changed.
        If FileChanged(sJFL) = False Then
            AddProgress("No Change - Skipping Conversion")
            Return False
        End If

        Dim bValidate As Boolean = False

        ' Point cloud validation only runs when the company list mentions one of these two names.
        If sCompanyList.Contains("Syralin") Then
            bValidate = True
        End If

        If sCompanyList.Contains("GALNOLIN") Then
            bValidate = True
        End If


        If bValidate Then
            ValidatePointClouds(sJFL)
        End If

        Dim sForms As String = sRoot & "\Forms"

        ClearFolder(sExports)
        ' These settings are written before the conversion is started, and SKIPEXPORTIFNOFORM is
        ' fixed to 1 for publishing.
        SetConfigSetting("DESKTOPFORMSFOLDER", sForms)
        SetConfigSetting("GPSPROJECTION", sProjection)
        SetConfigSetting("PUBLISHPROJECT", sPublishProject)
        SetConfigSetting("SKIPEXPORTIFNOFORM", "1")
        SetConfigSetting("EXPORTCOMPANY", sCompanyID)
        SetConfigSetting("COMPANYTOKEN", sToken)

        Dim xj As New JFLtoSHP

        AddProgress(" Converting")
        xj.ConvertJFLtoSHP(sJFL, sExports, True)

        ' With PUBLISHONLY set, the run ends after the shapefile conversion, plus a KML when the
        ' value is KML. Renaming, zipping and upload are skipped.
        If sPublishOnly <> "" Then
            If sPublishOnly = "KML" Then
                Dim ASCIIConverter As New JFLtoASCII
                AddProgress("Additional Convert")

                ASCIIConverter.ConvertJFLtoKML(sJFL, sExports & "\" & sCompanyID & ".KML", "")
            End If

            Return True
        End If


        ' Each check is a substring test on the lower-cased staging path. A path containing
        ' several of these names triggers several renames in this order.
        If sExports.ToLower.Contains("mxdots2") Then RenameSHPCompoents(sExports, "2")
        If sExports.ToLower.Contains("mxdots3") Then RenameSHPCompoents(sExports, "3")
        If sExports.ToLower.Contains("mxdots4") Then RenameSHPCompoents(sExports, "4")
        If sExports.ToLower.Contains("mxdots5") Then RenameSHPCompoents(sExports, "5")
        If sExports.ToLower.Contains("mxdots6") Then RenameSHPCompoents(sExports, "6")
        If sExports.ToLower.Contains("mxdots7") Then RenameSHPCompoents(sExports, "7")
        If sExports.ToLower.Contains("mxdots8") Then RenameSHPCompoents(sExports, "8")
        If sExports.ToLower.Contains("mxdots9") Then RenameSHPCompoents(sExports, "9")

        If sExports.ToLower.Contains("mxdotsitm2") Then RenameSHPCompoents(sExports, "2")
        If sExports.ToLower.Contains("mxdotsitm3") Then RenameSHPCompoents(sExports, "3")
        If sExports.ToLower.Contains("mxdotsitm4") Then RenameSHPCompoents(sExports, "4")
        If sExports.ToLower.Contains("mxdotsitm5") Then RenameSHPCompoents(sExports, "5")
        If sExports.ToLower.Contains("mxdotsitm6") Then RenameSHPCompoents(sExports, "6")
        If sExports.ToLower.Contains("mxdotsitm7") Then RenameSHPCompoents(sExports, "7")
        If sExports.ToLower.Contains("mxdotsitm8") Then RenameSHPCompoents(sExports, "8")
        If sExports.ToLower.Contains("mxdotsitm9") Then RenameSHPCompoents(sExports, "9")


        ' The shapefiles are zipped into the staging folder itself, and that whole folder is then
        ' uploaded to the hosted account's Public area.
        ZipSHPSeparateSHPFiles(sExports, sExports)

        UploadFolder(sHostedAccount, sExports, "Public", False)

        Return True

    End Function

    ''' <summary>
    ''' Runs a single-company export without the count or file-change checks that PublishToCarto
    ''' uses.
    ''' </summary>
    Private Function PrepareForExport(sHostedAccount As String, sRootFolder As String, sFilter As String, sTable As String)
        Dim xKConv As New pelrito.clsJFLtoPostGIS

        Dim sCompanyID As String = sHostedAccount.Replace("K-", "")
        System.IO.Directory.CreateDirectory(sRootFolder & "\Temp")
        Dim sJFL As String = sRootFolder & "\Temp\MXTrial.JFL"
        Dim sExports As String = sRootFolder & "\StageingArea"

        Dim sProjection As String = GetConfigSettingMasterConsole(sCompanyID, "GPSPROJECTION")
        If sProjection = "" Then
            sProjection = "OSGB"
        End If

        Dim sRemoteTable As String = GetDirectConnectionSetting(sCompanyID, sTable, "SOURCETABLE")
        Dim sConnectionSchema As String = sRootFolder & "\KportalHostedPostGIS.postgisconnection"

        ' sFilter is appended directly after the closing quote of the company value. It must
        ' therefore bring its own leading space and conjunction, as in " AND featclass='Pole'".
        Dim sQuery As String = "Select foid,ST_AsText(geom),featclass,company,fielduser,json,inspectjson FROM " & sTable & " WHERE company ='" & sCompanyID & "'"

        If sFilter <> "" Then
            sQuery = sQuery & sFilter
        End If

        If xKConv.RebuildJFLfromPostGISDBquery(sConnectionSchema, sTable, "MXTrial", sQuery, sJFL) < 0 Then
            Return False
        End If

        RemoveShit(sJFL)

        Dim sForms As String = sRootFolder & "\Forms"

        ClearFolder(sExports)
        SetConfigSetting("DESKTOPFORMSFOLDER", sForms)
        SetConfigSetting("GPSPROJECTION", sProjection)


        Dim xj As New JFLtoSHP

        xj.ConvertJFLtoSHP(sJFL, sExports, True)

        ZipSHPSeparateSHPFiles(sExports, sExports)
        UploadFolder(sHostedAccount, sExports, "public", False)

        Return True

    End Function

    ''' <summary>
    ''' Returns the ProgramDef-&lt;name&gt; entry from the company's K-Config.txt, or an empty
    ''' string when that file does not exist.
    ''' </summary>
    Private Function GetProgramDefintion(sCompany As String, sProgrammeName As String) As String

        Dim sKConfig As String = _sPortalConfigFolder & "\" & sCompany & "\K-Config.txt"
        Dim sMatch As String = "ProgramDef-" & sProgrammeName

        AddProgress("Looking in " & sKConfig & " for " & sMatch)

        If IO.File.Exists(sKConfig) = False Then
            Return ""
        End If

        Return GetSettingEx(sMatch, sKConfig)

    End Function

    ''' <summary>
    ''' Builds the minimal job header JSON object. Company is written last because it is the only
    ''' pair with no trailing comma.
    ''' </summary>
    Friend Shared Function mkJobHeader(sName As String, sFieldUser As String, sCompany As String) As String

        Dim sReturn As String = "{"

        sReturn = sReturn & mkJSONpair("Name", sName) & ","
        sReturn = sReturn & mkJSONpair("User", sFieldUser) & ","
        sReturn = sReturn & mkJSONpair("DateCreated", StandardDate(Date.Now)) & ","
        sReturn = sReturn & mkJSONpair("Company", sCompany)

        sReturn = sReturn & "}"

        Return sReturn
    End Function


    ''' <summary>
    ''' This overload adds Project, TimeCreated and, when the company's K-Config defines one, a
    ''' FeatureList to the header.
    ''' </summary>
    Private Function mkJobHeader(sName As String, sFieldUser As String, sCompany As String, sProject As String, sProgammeSet As String) As String

        Dim sFeatureList = GetProgramDefintion(sCompany, sProgammeSet)

        Dim sReturn As String = "{" & mkJSONpair("Name", sName) & ","
        sReturn = sReturn & mkJSONpair("User", sFieldUser) & ","
        sReturn = sReturn & mkJSONpair("Project", sProject) & ","
        sReturn = sReturn & mkJSONpair("DateCreated", StandardDate(Date.Now)) & ","
        sReturn = sReturn & mkJSONpair("TimeCreated", Date.Now.ToString("HH:mm:ss")) & ","

        If sFeatureList <> "" Then
            sReturn = sReturn & mkJSONpair("FeatureList", sFeatureList) & ","
        End If

        sReturn = sReturn & mkJSONpair("Company", sCompany)

        sReturn = sReturn & "}"

        Return sReturn
    End Function

    ''' <summary>
    ''' Replaces the first line with sNewHeader and keeps only the lines that have a _CLASS value.
    ''' An old header line without _CLASS is dropped, and so is any blank or malformed line.
    ''' </summary>
    Private Function UpdateJFLHeader(sJFL As String, sNewHeader As String) As Boolean

        If IO.File.Exists(sJFL) = False Then
            Return False
        End If

        Dim sAllLines As String() = File.ReadAllLines(sJFL)

        Dim xWriter As New System.IO.StreamWriter(sJFL)
        xWriter.WriteLine(sNewHeader)

        For Each sLine In sAllLines
            If ExtractJSONfield("_CLASS", sLine) <> "" Then
                xWriter.WriteLine(sLine)
            End If
        Next

        xWriter.Close()
        Return True

    End Function

    Private Sub UpdateJobHeaderWithJobCardDetails(sJFL As String, sJobCardLine As String)

        'this reads all lines of the JFL, potentially adds values to the job header:
        '
        '        "_FIELD_USER":"WO",
        '        "_CLASS":"JobCard",
        '         ....fields to copy over to job header...

        Dim sAllLines As String() = File.ReadAllLines(sJFL)
        ' The file contents are already in sAllLines, so truncating the file by opening the writer
        ' loses nothing.
        Dim xWriter As New System.IO.StreamWriter(sJFL)

        Dim iLineCount As Integer = 0

        For Each sLine In sAllLines

            ' Job card values are only merged into the first line, which is the header written by
            ' FilterJFL.
            If iLineCount = 0 Then

                Dim lNames As List(Of String) = ExtractJSONFieldNames(sJobCardLine)

                For Each sKey In lNames

                    ' System fields starting with an underscore, and the identity fields
                    ' featclass, User, project and jobname, are never copied over the header's own
                    ' values.
                    If sKey.StartsWith("_") Then
                        Continue For
                    End If

                    If sKey = "featclass" Then
                        Continue For
                    End If

                    If sKey = "User" Then 'eg _CREATOR
                        Continue For

                    End If

                    If sKey = "project" Then
                        Continue For
                    End If

                    If sKey = "jobname" Then
                        Continue For
                    End If

                    Dim sValue As String = ExtractJSONfield(sKey, sJobCardLine)

                    ' Values beginning with ! are not copied.
                    If sValue.StartsWith("!") Then
                        Continue For
                    End If

                    sLine = UpdateJSONField(sKey, sValue, sLine)

                Next
            End If

            'rename _CLASS
            Dim sClass As String = ExtractJSONfield("_CLASS", sLine)

            ' Every JobCard record is renamed to JobLocation, whether or not its values were
            ' merged.
            If sClass.ToUpper = "JOBCARD" Then
                sLine = UpdateJSONField("_CLASS", "JobLocation", sLine)
            End If

            xWriter.WriteLine(sLine)
            iLineCount += 1

        Next

        xWriter.Close()

    End Sub

    ''' <summary>
    ''' Rewrites the JFL with a freshly built header followed by only the records that match
    ''' sFullFilter, then folds the job card's details into that header.
    ''' </summary>
    Private Sub FilterJFL(sJFL As String, sFullFilter As String, sFieldUser As String, sCompany As String, sProject As String, sProgrammeSet As String)

        'set this header to first line of jfl

        Dim sAllLines As String() = File.ReadAllLines(sJFL)
        Dim xWriter As New System.IO.StreamWriter(sJFL)

        Dim sJobCard As String = ""

        Dim iLine As Integer = 0
        Dim sHeader As String = ""

        ' A project named Default is replaced by the first Project value found in the file, if any
        ' line has one.
        If sProject = "Default" Then

            For Each sInLine In sAllLines

                Dim sProjectLine As String = ExtractJSONfield("Project", sInLine)
                If sProjectLine <> "" Then
                    sProject = sProjectLine
                    Exit For
                End If
            Next
        End If

        sHeader = mkJobHeader(Path.GetFileNameWithoutExtension(sJFL), sFieldUser, sCompany, sProject, sProgrammeSet)

        xWriter.WriteLine(sHeader)

        For Each sLine In sAllLines

            ' Matching is tested on the mkForceDaldarixJSON form of the line, but the line written
            ' out is the mkKmobileJSON2 form.
            sLine = mkKmobileJSON2(sLine)
            Dim sForcedLine As String = mkForceDaldarixJSON(sLine)

            Dim sClass As String = ExtractJSONfield("_CLASS", sForcedLine)

            ' If several JobCard records exist, the last one seen is the one merged into the
            ' header.
            If sClass.ToUpper = "JOBCARD" Then
                sJobCard = sForcedLine
            End If

            ' The filter uses field:value pairs joined by | or " AND ". For example, "Status:Open
            ' OR Closed AND Type:Pole" becomes "Status:Open OR Closed|Type:Pole".
            If sFullFilter.Contains(" AND ") Then

                sFullFilter = sFullFilter.Replace(" AND ", "|")

            End If

            Dim bMatch As Boolean = True

            If sFullFilter = "" Then
                bMatch = True
            Else
                ' The loop runs from 0 to the number of separators, so two pairs joined by one |
                ' give iField 0 and 1. Every pair must match for the line to be kept.
                Dim iCount As Integer = getCharCount(sFullFilter, "|")

                For iField = 0 To iCount

                    Dim sPair As String = getCSVField(iField, sFullFilter, "|")
                    Dim sField As String = getCSVField(0, sPair, ":")
                    Dim sVal As String = getCSVField(1, sPair, ":")

                    ' A field missing from the line compares as an empty string, so it only
                    ' matches an empty filter value.
                    Dim sLineVal As String = ExtractJSONfield(sField, sForcedLine)
                    If sLineVal <> "" Then
                        sLineVal = sLineVal
                    End If

                    ' "Open OR Closed" becomes a list of alternatives, and any one of them
                    ' matching case-insensitively satisfies the pair.
                    If sVal.Contains(" OR ") Then
                        sVal = sVal.Replace(" OR ", "|")
                        Dim splitVals As String() = sVal.Split(Chr(124))

                        Dim bMatch2 As Boolean = False

                        For Each cpt As String In splitVals
                            If cpt.ToLower = sLineVal.ToLower Then
                                bMatch2 = True
                            End If
                        Next

                        If bMatch2 = False Then
                            bMatch = False
                        End If


                    Else
                        ' A single value must equal the line's value, ignoring case.
                        If sLineVal.ToLower <> sVal.ToLower Then
                            bMatch = False

                        End If
                    End If

                Next


            End If

            If bMatch = True Then
                xWriter.WriteLine(sLine)
            End If

            iLine = iLine + 1
        Next

        xWriter.Close()


        'update the job header with any updated values from the jobcard
        If sJobCard <> "" Then
            ' UpdateJobHeaderWithJobCardDetails reopens the same file, so it may only run after
            ' the writer above is closed.
            UpdateJobHeaderWithJobCardDetails(sJFL, sJobCard)

        End If
    End Sub

    Private Function ConvertDXFToJFL(sDXF As String, sJFL As String) As Boolean
        Dim xConverter As New JFLtoASCII
        ' Text entities in the DXF are ignored during conversion.
        xConverter.SetConversionSetting("IGNOREDXFTEXT", "True")
        Return xConverter.ConvertDXFtoJFL(sDXF, sJFL, "")

    End Function

    Private Function ConvertCSVToJFL(sCSV As String, sJFL As String, sCompany As String) As Boolean
        Dim xConverter As New JFLtoASCII
        ' The company is passed to the converter under the IIS setting.
        xConverter.SetConversionSetting("IIS", sCompany)
        Return xConverter.ConvertCSVtoJFL(sCSV, sJFL, "")

    End Function
    Private Function ConvertCSVToJFL2(sCSV As String, sCompany As String, sJFLFolder As String) As Boolean

        Dim xConverter As New JFLtoASCII
        Dim sJFL As String = sJFLFolder & "\" & Path.GetFileNameWithoutExtension(sCSV) & ".JFL"
        Dim bResult As Boolean = xConverter.ConvertCSVtoJFL(sCSV, sJFL, "Manual")

        ' The job header is only rewritten when the conversion succeeded, and it uses the file
        ' name as the job name and Manual as the programme.
        If bResult = True Then
            UpdateJobHeader(sJFL, sCompany, "", Path.GetFileNameWithoutExtension(sJFL), "Manual")
        End If


        Return bResult

    End Function

    Private Sub ConvertXLSToCSVs(sXLS As String)
        ' The conversion runs in the external synoTec.exe under the application folder, with a
        ' pipe-separated command such as "XLS2CSV|C:\in\book.xls".
        Dim sApp As String = getAppPath() & "\xlsApp\synoTec.exe"
        Dim sCommand As String = "XLS2CSV|" & sXLS

        Dim sFolderOut As String = Path.GetDirectoryName(sXLS) & "\CSVs"
        System.IO.Directory.CreateDirectory(sFolderOut)
        ' Old TXT files in the CSVs folder are cleared before the external tool runs.
        DeleteFiles(sFolderOut, "*.TXT")

        Debug.Print(sCommand)
        logtofile("XLStoCSV" & sCommand)
        pelritoUtils.StartNewApp(sApp, sCommand, True, True, False)

    End Sub

    Private Function ConvertRepairXLSToJFL2(sXLS As String, sCompany As String, sJFLFolder As String) As Boolean

        Dim xConverter As New JFLtoASCII
        Dim sJFL As String = sJFLFolder & "\" & Path.GetFileNameWithoutExtension(sXLS) & ".JFL"
        Dim bResult As Boolean = False

        ' Only paths containing REPAIR SCHEDULE, in any case, are converted, and any other
        ' spreadsheet returns False. The design is matched against the company's HEnetwork.jfl
        ' reference network.
        If sXLS.ToUpper.Contains("REPAIR SCHEDULE") Then

            ConvertXLSToCSVs(sXLS)

            Dim sMYFolder As String = _sMasterConsoleDataFolder & "\" & sCompany & " K-matic"
            Dim sNetwork As String = sMYFolder & "\ReferenceNetwork\HEnetwork.jfl"
            bResult = xConverter.Convert1DRepairDesignToJFL(sCompany, sXLS, sJFL, sNetwork)

        End If

        'name may need wrangling here

        '        The spreadsheet details require the user to input the location of the OB Slip in a text format and this text needs to be cross referenced with the network list.
        'The MDR Project names can be cross referenced with the OB Slip Reference.

        Return bResult

    End Function

    Private Function ConvertSHPToJFL(sSHP As String, sJFL As String) As Boolean
        ' goes straight SHP to JFL

        Dim xConverter As New JFLtoSHP
        ' DUPLICATEFOIDONIMOPRT is always enabled for shapefile imports.
        xConverter.SetSetting("DUPLICATEFOIDONIMOPRT", "True")

        ' When a company name is forced into FOIDs, that company's Forms folder becomes the
        ' desktop forms folder before the conversion.
        If _sForceCompanyNameinFOID <> "" Then
            Dim sForms As String = GetMyMasterConsoleRootFolder(_sForceCompanyNameinFOID) & "\Forms"
            SetConfigSetting("DESKTOPFORMSFOLDER", sForms)
            xConverter.SetSetting("COMPANYNAME", _sForceCompanyNameinFOID)
        End If

        Return xConverter.ConvertSHPtoJFL(sSHP, sJFL, "")

    End Function

    Private Function ConvertMIDToJFL(sMID As String, sJFL As String) As Boolean

        Dim xConverter As New JFLtoASCII
        Return xConverter.ConvertMIDMIFtoJFL(sMID, sJFL, "")

    End Function


    ''' <summary>
    ''' The XML format is decided by a plain text search of the whole file. LandXML is checked
    ''' first, so a file containing both markers is reported as LANDXML, and a missing or
    ''' unrecognised file gives an empty string.
    ''' </summary>
    Private Function DecideXMLFormat(sXML As String) As String

        If IO.File.Exists(sXML) = False Then
            Return ""
        End If

        Dim sXMLContents As String = ReadCompleteFile(sXML)

        If sXMLContents.Contains("LandXML") Then
            Return "LANDXML"

        End If

        If sXMLContents.Contains("List_Animals") Then
            Return "HERDXML"
        End If

        Return ""
    End Function

End Class
