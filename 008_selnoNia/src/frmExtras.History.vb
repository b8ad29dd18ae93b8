' Several independent utility routines hang off a form's link labels, and each prompts for folders
' or files and then rewrites data on disk. One reads job files from an inbox to write per-task
' history lines. One generates gully inspection history and enriched asset records. One builds
' batch scripts that convert point-cloud LAS folders. Others stage finished inventory jobs for
' replay, create ward and road folder trees with line shapefiles, pack a text correction grid into
' 16-bit binary, patch form definition files in place, and compile an archive list from CSV
' lookups.
Imports System.IO
Imports fenveNia.Coordsys

Imports pelritoJFLtoIceDOCX

Partial Public Class frmExtras
    Inherits System.Windows.Forms.Form


#Region "BRIRERA"


    ''' <summary>
    ''' Scans every line once and fills the ByRef outputs from lines by prefix, so a later matching
    ''' line overwrites an earlier one; blank or whitespace-only lines are neither parsed nor
    ''' counted, and the return value is the count of the rest.
    ''' </summary>
    Private Function ReadJFLDetails(ByVal sJFL As String, ByRef sTaskName As String, ByRef sFirstDate As String, ByRef sLastDate As String, ByRef sStatus As String, ByRef sUser As String) As Integer
        Dim sLines As String() = File.ReadAllLines(sJFL)

        Dim iCount As Integer = 0
        For Each sLine In sLines
            If sLine.Trim = "" Then

            Else
                iCount += 1
                ' A "{Name" header sets task, creation date and user, and resets the status to
                ' Assigned, so a header after a finish line would undo that finish.
                If sLine.StartsWith("{Name") Then
                    sTaskName = pelritoUtils.ExtractJSONfield("Name", sLine)
                    sTaskName = sTaskName.Replace("  ", " ")
                    sFirstDate = pelritoUtils.ExtractJSONfield("DateCreated", sLine)
                    sUser = pelritoUtils.ExtractJSONfield("User", sLine)
                    sStatus = "Assigned"
                End If
                ' Once a finish line has been seen, later reopen lines are ignored, so the status
                ' cannot drop back from Finished to Ongoing.
                If sLine.StartsWith("{JobReopened:") And sStatus <> "Finished" Then
                    Dim sVal As String
                    sVal = pelritoUtils.ExtractJSONfield("JobReopened", sLine)
                    ' Only the text before the first space of the value is kept as the last date.
                    sLastDate = pelritoUtils.getCSVField(0, sVal, " ")
                    sStatus = "Ongoing"
                End If
                If sLine.StartsWith("{FinishedTime:") Then
                    Dim sVal As String
                    sVal = pelritoUtils.ExtractJSONfield("FinishedTime", sLine)
                    sLastDate = pelritoUtils.getCSVField(0, sVal, " ")
                    sStatus = "Finished"
                End If
            End If
        Next


        Return iCount

    End Function


    ''' <summary>
    ''' Handles one inbox subfolder: each qualifying export is summarised by ReadJFLDetails, and two
    ''' or three lines are appended to a history text file named after the task, in the history
    ''' folder.
    ''' </summary>
    Private Sub ProcessBRIRERAInboxFolder(ByVal sFolder As String, ByVal sPDFFolder As String, ByVal sHistoryFolder As String)

        Dim sFiles As String() = Directory.GetFiles(sFolder, "*.*")
        For Each sF As String In sFiles
            Dim bSkip As Boolean
            bSkip = False
            ' Three filters: a "(" anywhere in the path, any extension other than .exported
            ' (case-insensitive), or fewer than three spaces in the base name each exclude the
            ' file.
            If sF.Contains("(") Then bSkip = True
            If Path.GetExtension(sF).ToLower <> ".exported" Then
                bSkip = True
            End If
            If pelritoUtils.getCharCount(Path.GetFileNameWithoutExtension(sF), " ") < 3 Then bSkip = True

            If Not bSkip Then
                Dim sName As String = FindLastSegmentName(sF)
                Dim sTaskname As String = ""
                Dim sFirstDate As String = ""
                Dim sLastDate As String = ""
                Dim sStatus As String = ""
                Dim sUser As String = ""

                Dim iRecords As Integer = 0
                iRecords = ReadJFLDetails(sName, sTaskname, sFirstDate, sLastDate, sStatus, sUser)
                Debug.Print(sTaskname + " " + sStatus + " " + sFirstDate + " " + sLastDate)
                ' Several exports that share a task name all append to the same history file, one
                ' line group per export.
                Dim shsf As String = sHistoryFolder + "\" + sTaskname + ".TXT"
                pelritoUtils.AppendToFile(shsf, "Assignment:" + sTaskname + ", FieldUser:" + sUser + ", At:" + sFirstDate)
                ' The Received line always uses the last date, which stays empty when the job has
                ' no reopen or finish line.
                pelritoUtils.AppendToFile(shsf, "Received:" + sTaskname + ", FieldUser:" + sUser + ", At:" + sLastDate + "," + iRecords.ToString + "records")
                If sStatus = "Finished" Then
                    pelritoUtils.AppendToFile(shsf, "Finished:" + sTaskname + ", FieldUser:" + sUser + ", At:" + sLastDate + "," + iRecords.ToString + "records")
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Visits only the immediate subfolders of the inbox; files in the inbox root itself are not
    ''' read.
    ''' </summary>
    Private Sub ProcessBRIRERAInbox(ByVal sFolder As String, ByVal sPDFFolder As String, ByVal sHistoryFolder As String)
        Dim sFolders As String() = Directory.GetDirectories(sFolder)
        For Each sF As String In sFolders
            ProcessBRIRERAInboxFolder(sF, sPDFFolder, sHistoryFolder)
        Next
    End Sub


    Private Sub lnkBRIRERAHistory_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkESBHistory.LinkClicked
        Dim sFolder As String = InputBox("BRIRERA Inbox", "", "C:\Users\jsmith\Documents\Daldarix\CUSTOMERSETUPS\BRIRERA Daldarix\DesktopData\Inbox")
        Dim sPDFFolder As String = InputBox("BRIRERA PDF", "", "C:\inetpub\wwwroot\melratecApp\brirera\exports\PDFs")
        Dim sHistoryFolder As String = InputBox("BRIRERA PDF", "", "C:\daldarix\Docs\WebData\BRIRERA\K-history")
        ' Only an empty inbox answer cancels; the other two prompts are taken as given.
        If sFolder = "" Then Exit Sub
        ProcessBRIRERAInbox(sFolder, sPDFFolder, sHistoryFolder)

    End Sub
#End Region


#Region "Gullys"

    ''' <summary>
    ''' Both bounds are exclusive, so isbweteen(50, 50, 55) is False and only 51 to 54 pass.
    ''' </summary>
    Private Function isbweteen(ByVal i As Integer, ByVal l As Integer, ByVal u As Integer) As Boolean
        If i > l And i < u Then
            isbweteen = True
        Else
            isbweteen = False
        End If
    End Function


    ''' <summary>
    ''' Splits the plane into four quadrants around fixed X and Y thresholds; a point lying exactly
    ''' on either threshold matches no strict comparison and falls through to "Area 5".
    ''' </summary>
    Private Function CalcAreaName(ByVal sGEOM As String) As String

        Dim GEOMPt As New pelritoMaths.dPT3d(sGEOM)
        If GEOMPt.X < 526033 And GEOMPt.Y < 170611 Then
            Return "Area 1"
        ElseIf GEOMPt.X < 526033 And GEOMPt.Y > 170611 Then
            Return "Area 2"
        ElseIf GEOMPt.X > 526033 And GEOMPt.Y > 170611 Then
            Return "Area 3"
        ElseIf GEOMPt.X > 526033 And GEOMPt.Y < 170611 Then
            Return "Area 4"
        Else
            Return "Area 5"
        End If
    End Function

    ''' <summary>
    ''' Reads a gully JFL and writes two files: six yearly inspection records per gully to the
    ''' history file, and a copy of each gully line, re-classed and with its last-inspection fields
    ''' filled, to the "plus" file.
    ''' </summary>
    Private Sub ProcessGullyAssets(ByVal sGullyJFL As String, ByVal sHistoryJFL As String, ByVal sGullyPlusJFL As String)

        Dim sLines As String() = File.ReadAllLines(sGullyJFL)
        Dim sw As New StreamWriter(sHistoryJFL)
        Dim swPlus As New StreamWriter(sGullyPlusJFL)
        Dim iCount As Integer = 0
        For Each sLine As String In sLines
            ' Lines without a _FOID value are skipped entirely and do not advance the counter, so
            ' header or bracket lines do not shift the defect pattern.
            Dim sID As String = ExtractJSONfield("_FOID", sLine)
            Dim sGEOM As String = ExtractJSONfield("_GEOM", sLine)
            If sID = "" Then
            Else
                Dim sInsp As String = ""
                Dim sClen As String = ""
                ' Defaults are a 12-month schedule, "Correct" recommendation and 50% silt; the
                ' three site checks that follow shorten only the schedule to 6 months.
                Dim sSchedule As String = "12 Months"
                Dim sSRecom As String = "Correct"
                Dim sSiltLev As String = "50%"
                Dim sLstSilt As String = ""
                Dim sArea As String = CalcAreaName(sGEOM)
                Dim sSite As String = ExtractJSONfield("SiteName", sLine)
                If sSite = "Merton High Street" Then sSchedule = "6 Months"
                If sSite = "Merton Road" Then sSchedule = "6 Months"
                If sSite = "Kingston Road" Then sSchedule = "6 Months"
                If sSite = "Hartfield Road" Or sSite = "Graham Road" Then
                    sSiltLev = "100%"
                    sSRecom = "Increase"
                End If
                If sSite = "Grove Road" Or sSite = "Laburnum Road" Then
                    sSiltLev = "25%"
                    sSRecom = "Decrease"
                End If
                ' The final-year silt level starts as the site's normal level and may then be
                ' overridden per site, so a site can show a usual 50% but 100% at its latest
                ' visit.
                sLstSilt = sSiltLev
                If sSite = "Beulah Road" Or sSite = "Russell Road" Then
                    sLstSilt = "100%"
                End If
                If sSite = "Norman Road" Then
                    sLstSilt = "25%"
                End If


                sClen = "Yes"
                sInsp = "No Defect"
                ' iCount cycles 0 to 99 across valid gullies, so positions 51 to 54 and 91 to 94
                ' become "Parked Car" and position 25 "Jammed Grid"; the first gully is position
                ' 0.
                If isbweteen(iCount, 50, 55) Or isbweteen(iCount, 90, 95) Then
                    sClen = "No"
                    sInsp = "Parked Car"
                ElseIf iCount = 25 Then
                    sClen = "No"
                    sInsp = "Jammed Grid"
                End If
                Dim sLstVisit As String = ""
                Dim sLstInspect As String = ""
                Dim sLstCleDt As String = ""
                ' Only the 2016 pass uses the computed clean, defect and silt values; earlier
                ' years are always cleaned with no defect.
                For iYear As Integer = 2011 To 2016

                    Dim sE As String = "{"
                    Dim Inspect As String = "No Defect"
                    Dim Clean As String = "Yes"
                    If iYear = 2016 Then Clean = sClen
                    If iYear = 2016 Then Inspect = sInsp
                    ' sSiltLev is overwritten here, but it is re-initialised for each gully, so
                    ' this affects only the 2016 record.
                    If iYear = 2016 Then sSiltLev = sLstSilt
                    ' After the loop this holds the 2016 inspection id, for example "G12-2016" for
                    ' a gully with _FOID "G12", which the plus record then uses as its last
                    ' inspection.
                    sLstInspect = sID + "-" + CStr(iYear)

                    sLstVisit = "01/03/" + CStr(iYear)

                    ' The last clean date only advances in cleaned years, so a gully not cleaned
                    ' in 2016 keeps "01/03/2015".
                    If Clean = "Yes" Then
                        sLstCleDt = "01/03/" + CStr(iYear)

                    End If


                    sE = sE + mkJSONpair("_CLASS", "GullyInspect") + ","
                    sE = sE + mkJSONpair("_FOID", sLstInspect) + ","
                    sE = sE + mkJSONpair("_GEOM", sGEOM) + ","
                    sE = sE + mkJSONpair("GullyID", sID) + ","
                    sE = sE + mkJSONpair("InspectDate", sLstVisit) + ","
                    sE = sE + mkJSONpair("InspectTime", "14:32") + ","
                    sE = sE + mkJSONpair("SiltLevel", sSiltLev) + ","
                    sE = sE + mkJSONpair("Cleaned", Clean) + ","
                    sE = sE + mkJSONpair("Defect", Inspect) + ","
                    sE = sE + mkJSONpair("DefectPhoto", "") + ","

                    ' Each record ends with a trailing "," inside the braces and a "," after them,
                    ' and is written one per line.
                    sE = sE + "},"
                    sw.WriteLine(sE)

                Next
                ' Re-classing matches only the exact text _CLASS:"Gully"; a line formatted
                ' differently keeps its class while its other fields are still replaced.
                sLine = sLine.Replace("_CLASS:""Gully""", "_CLASS:""GullyPlus""")
                sLine = ReplaceJSONfield("Schedule", sSchedule, sLine)
                sLine = ReplaceJSONfield("InsArea", sArea, sLine)
                sLine = ReplaceJSONfield("RecomSched", sSRecom, sLine)
                sLine = ReplaceJSONfield("LstInspect", sLstInspect, sLine)
                sLine = ReplaceJSONfield("LstVisitDt", sLstVisit, sLine)
                sLine = ReplaceJSONfield("LstCleanDt", sLstCleDt, sLine)
                sLine = ReplaceJSONfield("LstClean", sClen, sLine)

                sLine = ReplaceJSONfield("LstSiltLev", sLstSilt, sLine)
                sLine = ReplaceJSONfield("LastDefect", sInsp, sLine)

                swPlus.WriteLine(sLine)

                iCount += 1

                ' Wrap the counter so the defect positions repeat every 100 gullies.
                If iCount >= 100 Then iCount = 0

            End If
        Next
        sw.Close()
        swPlus.Close()
    End Sub


    ''' <summary>
    ''' Both output files are placed beside the chosen source file, and StreamWriter replaces any
    ''' existing content in them.
    ''' </summary>
    Private Sub lblGullyHistory_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblGullyHistory.LinkClicked
        Dim sGullyJFL As String = InputBox("Gully", "", "C:\daldarix\Data\VALTAVIA Daldarix\SampleSource\Gullys.JFL")
        If sGullyJFL = "" Then Exit Sub
        Dim sHistoryJFL As String = Path.GetDirectoryName(sGullyJFL) + "\" + "GullyHistory.JFL"
        Dim sGullyPJFL As String = Path.GetDirectoryName(sGullyJFL) + "\" + "GullyPlus.JFL"
        ProcessGullyAssets(sGullyJFL, sHistoryJFL, sGullyPJFL)
        MessageBox.Show("done")
    End Sub

#End Region

#Region "Potree"

    ''' <summary>
    ''' Writes one batch file holding the converter command line for a LAS file; it does not run the
    ''' conversion itself.
    ''' </summary>
    Private Sub ConvertSingleLASFile(ByVal sSourceLAS As String, ByVal sTargetFolder As String)

        Dim sTpl As String = "PotreeConverter.exe ""{LAS}"" -o ""{TARGET}"" -p index -a INTENSITY --intensity-range 0 65535 --overwrite --material INTENSITY --title K-Cloud --show-skybox --edl-enabled"
        ' The .bat name comes from the LAS base name. A same-named LAS file in another ward or
        ' road takes the next free numbered name, so no batch file of this run is overwritten.
        Dim sBatFile As String = _sPotreeAppFolder + "\" + Path.GetFileNameWithoutExtension(sSourceLAS) + ".bat"
        ' The first collision yields "name_2.bat", then "name_3.bat", and so on.
        Dim iCount As Integer = 1
        While File.Exists(sBatFile)
            iCount += 1
            sBatFile = _sPotreeAppFolder + "\" + Path.GetFileNameWithoutExtension(sSourceLAS) + "_" + iCount.ToString + ".bat"
        End While
        ' The LAS path and target folder are inserted inside quotes, so paths with spaces stay
        ' single arguments.
        sTpl = sTpl.Replace("{LAS}", sSourceLAS)
        sTpl = sTpl.Replace("{TARGET}", sTargetFolder)
        ' The web target folder is created up front, before any batch is run.
        Directory.CreateDirectory(sTargetFolder)
        File.WriteAllText(sBatFile, sTpl)


    End Sub
    ''' <summary>
    ''' All LAS files of one road write to the same target folder, named by company, ward and road.
    ''' </summary>
    Private Sub ConvertSingleRoadLASFolder(ByVal sCompany As String, ByVal sSourceWardFolder As String, ByVal sSingleWardName As String, ByVal sSingleRoadName As String, ByVal sWWWRoot As String)
        Dim sFiles As String() = Directory.GetFiles(sSourceWardFolder + "\" + sSingleWardName + "\" + sSingleRoadName, "*.las")
        For Each sLASFile As String In sFiles
            'make bat file
            Dim sTarget As String = sWWWRoot + "\" + sCompany + "\" + sSingleWardName + "\" + sSingleRoadName
            ConvertSingleLASFile(sLASFile, sTarget)

        Next


    End Sub

    ''' <summary>
    ''' Each road is one subfolder of the ward folder; only its folder name is passed on, and the
    ''' path is rebuilt from the parts downstream.
    ''' </summary>
    Private Sub ConvertSingleWardLASFolder(ByVal sCompany As String, ByVal sSourceWardFolder As String, ByVal sSingleWardName As String, ByVal sWWWRoot As String)
        Dim sFolders As String() = Directory.GetDirectories(sSourceWardFolder + "\" + sSingleWardName)
        For Each sSingleRoadFolder As String In sFolders
            ConvertSingleRoadLASFolder(sCompany, sSourceWardFolder, sSingleWardName, Path.GetFileName(sSingleRoadFolder), sWWWRoot)
        Next


    End Sub

    ''' <summary>
    ''' Requires _sPotreeAppFolder to be set first, since both the batch files and the master script
    ''' are written there.
    ''' </summary>
    Private Sub ConvertAllLasFolders(ByVal sCompany As String, ByVal sSourceWardFolder As String, ByVal sWWWRoot As String)
        Dim sFolders As String() = Directory.GetDirectories(sSourceWardFolder)
        ' Clearing old batch files first, GoAll.bat included, lets each run number from scratch
        ' and keeps stale or self-referencing calls out of the master script.
        DeleteFiles(_sPotreeAppFolder, "*.bat")
        For Each sWardFolder As String In sFolders
            ConvertSingleWardLASFolder(sCompany, sSourceWardFolder, Path.GetFileName(sWardFolder), sWWWRoot)

        Next
        Dim sBats As String() = Directory.GetFiles(_sPotreeAppFolder, "*.bat")
        Dim sExec As String = ""
        For Each sBat As String In sBats
            ' Calls use bare file names, so GoAll.bat must be run with the converter folder as its
            ' working directory.
            sExec += "call " + Path.GetFileName(sBat) + Environment.NewLine
        Next
        WriteCompleteFile(_sPotreeAppFolder + "\GoAll.bat", sExec)

    End Sub
    Private Sub LinkLabel1_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Dim sSourceWardFolder As String = InputBox("LAS Folder", "", "F:\calrinix_sample_council_las\Extraction Data Repository\Wards")
        Dim sSouceCompany As String = InputBox("Company", "", "sample_council")
        Dim sWWWRoot As String = InputBox("WWW Root  Folder", "", "F:\wwwroot\potree")
        ' Stored in the shared field rather than passed along, because ConvertSingleLASFile and
        ' ConvertAllLasFolders both read it.
        _sPotreeAppFolder = InputBox("Potree Application Folder", "", "F:\PotreeConverter")
        ' The company prompt is not checked, so an empty answer only leaves that path segment
        ' empty.
        If sSourceWardFolder = "" Or sWWWRoot = "" Or _sPotreeAppFolder = "" Then Exit Sub

        ConvertAllLasFolders(sSouceCompany, sSourceWardFolder, sWWWRoot)
    End Sub

#End Region

#Region "Extract156"
    ''' <summary>
    ''' Scans at most the last ten lines for a finish marker; a file of 25 lines is searched from
    ''' index 15 to 24, and a shorter file is searched from the start.
    ''' </summary>
    Private Function isJobFinished(ByVal sJFL As String) As Boolean
        Dim sLines As String() = File.ReadAllLines(sJFL)
        Dim iStartLook As Integer = sLines.Length - 10
        If iStartLook < 0 Then iStartLook = 0
        For iScan As Integer = iStartLook To sLines.Length - 1
            If sLines(iScan).StartsWith("{FinishedTime") Then Return True
        Next
        Return False

    End Function


    ''' <summary>
    ''' Copies each "MV Inventory" export from the inbox subfolders into the stage folder as a .JFL
    ''' file when it was last written on or after the fixed cutoff date.
    ''' </summary>
    Private Sub CreateBRIRERAReplay(ByVal sSourceFolder As String, ByVal sStageFolder As String)
        Dim sFolders As String() = Directory.GetDirectories(sSourceFolder)

        Dim mindate As New Date(2017, 5, 1, 0, 0, 0, 0)
        For Each sF As String In sFolders

            Dim sFile As String() = Directory.GetFiles(sF, "MV Inventory*.exported")
            For Each sScanF As String In sFile
                Dim bDoit As Boolean = True
                Dim sName As String = FindLastSegmentName(sScanF)
                ' A file is used only when FindLastSegmentName returns its own path unchanged;
                ' otherwise it is skipped.
                If sScanF <> sName Then

                Else
                    Dim myObjFile As New FileInfo(sScanF)
                    If myObjFile.LastWriteTime < mindate Then bDoit = False


                    If bDoit Then
                        Dim ssts As String = Path.GetFileNameWithoutExtension(sScanF)
                        ' Removes a trailing "(n)" copy marker, so "MV Inventory 12 (3)" becomes
                        ' "MV Inventory 12 " with its trailing space kept, and that name gets the
                        ' .JFL extension.
                        Dim i As Integer = ssts.LastIndexOf("(")
                        If i > 0 Then ssts = ssts.Substring(0, i)
                        CopyFile(sScanF, sStageFolder + "\" + ssts + ".JFL")
                    End If


                End If
            Next

        Next

    End Sub

    Private Sub LinkLabel2_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        Dim sIB As String = InputBox("inbox", "", "C:\Users\jsmith\Documents\Daldarix\CUSTOMERSETUPS\BRIRERA Daldarix\DesktopData\Inbox")
        If sIB = "" Then Exit Sub
        Dim sFolder As String = InputBox("Replay", "", "C:\Users\jsmith\Documents\Daldarix\CUSTOMERSETUPS\BRIRERA Daldarix\DesktopData\Replay")
        If sFolder = "" Then Exit Sub
        CreateBRIRERAReplay(sIB, sFolder)
        MessageBox.Show("done")

    End Sub

#End Region

#Region "Create Wikipicas"
    ''' <summary>
    ''' Appends a single "CL" line record to CL.JFL in the folder and converts that whole file to a
    ''' shapefile, so repeated calls on one folder convert every record appended so far.
    ''' </summary>
    Private Sub CreateSHP(ByVal sGEOM As String, ByVal sName As String, ByVal sFolder As String)
        Dim sRec As String = "{"

        sRec = sRec + mkJSONpair("_FOID", sName) + ","
        sRec = sRec + mkJSONpair("_GEOM", sGEOM) + ","
        sRec = sRec + mkJSONpair("_CLASS", "CL")

        sRec = sRec + "}" + Environment.NewLine
        Dim sFile As String = sFolder + "\CL.JFL"
        AppendToFile(sFile, sRec)
        Dim JFtoSHP As New JFLtoSHP
        JFtoSHP.ConvertJFLtoSHP(sFile, sFolder, False)


    End Sub
    ''' <summary>
    ''' Reads a tab-separated list of ward, road, reference and geometry, and for each row creates
    ''' an export folder and a matching LAS folder named "road-ref" under the ward.
    ''' </summary>
    Private Function BuildKServicesStructure(ByVal sRoot As String, ByVal sSourceCompany As String, ByVal sSourceData As String)
        Dim sExportFolder As String = sRoot + "\\calrinix_" + sSourceCompany + "_data\Extraction Data Repository\Wards"
        Dim sLasFolder As String = sRoot + "\calrinix_" + sSourceCompany + "_las\Extraction Data Repository\Wards"
        Dim sLines As String() = File.ReadAllLines(sSourceData)
        For Each sLine As String In sLines
            Dim sward As String = getCSVField(0, sLine, vbTab)
            Dim sRoad As String = getCSVField(1, sLine, vbTab)
            Dim sRef As String = getCSVField(2, sLine, vbTab)
            Dim GEOM As String = getCSVField(3, sLine, vbTab)
            ' Rows with no ward are grouped under the folder name "UnkownWard".
            If sward = "" Then sward = "UnkownWard"
            ' Slashes cannot appear in a folder name, so "/" is written as "!!".
            sRef = sRef.Replace("/", "!!")
            ' Trailing zeros and then a bare dot are removed only when the reference has a dot, so
            ' "4.00" becomes "4" and "7.50" becomes "7.5", while "100" is left alone.
            If sRef.Contains(".") Then
                sRef = sRef.TrimEnd("0")
                sRef = sRef.TrimEnd(".")
            End If
            sRoad = sRoad.Trim(",")

            Directory.CreateDirectory(sExportFolder + "\" + sward + "\" + sRoad + "-" + sRef + "\Export")
            Directory.CreateDirectory(sLasFolder + "\" + sward + "\" + sRoad + "-" + sRef)
            ' A shapefile is made only when the row carries a geometry; the folders are created
            ' either way.
            If GEOM <> "" Then
                CreateSHP(GEOM, sRoad + "-" + sRef, sExportFolder + "\" + sward + "\" + sRoad + "-" + sRef)
            End If

        Next
    End Function

    Private Sub LinkLabel3_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel3.LinkClicked
        Dim sCompany As String = InputBox("Company", "", "Sampletown")
        If sCompany = "" Then Exit Sub

        Dim sBaseFolder As String = InputBox("RootFolder", "", "D:\k-servicesfolders")
        If sBaseFolder = "" Then Exit Sub
        Dim sRoadNameCSV As String = sBaseFolder + "\" + sCompany + "\roadnames.txt"
        BuildKServicesStructure(sBaseFolder + "\" + sCompany, sCompany, sRoadNameCSV)
        MessageBox.Show("done")
    End Sub
#End Region

#Region "Shift Grid"

    ''' <summary>
    ''' Adds the origin offset, scales to thousandths and rounds to a 16-bit value; for example
    ''' 100.123 with origin -100 gives 0.123, then 123. An input of exactly zero returns 0 without
    ''' the offset being applied.
    ''' </summary>
    Private Function CompressdShort(ByVal dVal As Double, ByVal dOrigin As Double) As Int16
        If dVal = 0 Then Return 0
        dVal = dVal + dOrigin
        dVal = dVal * 1000
        ' Above 32000 a message is shown but processing goes on, and Convert.ToInt16 throws
        ' OverflowException once the rounded value leaves the Int16 range.
        If System.Math.Abs(dVal) > 32000 Then MessageBox.Show("To Big")
        Return Convert.ToInt16(System.Math.Round(dVal))
    End Function

    ''' <summary>
    ''' Writes three Int16 values per source line, six bytes each in BinaryWriter's little-endian
    ''' order, with no header, so record n starts at byte 6 × n in line order.
    ''' </summary>
    Private Sub GenerateCompressedCorrectionFile(ByVal sSource As String, ByVal sTarget As String)

        DeleteFile(sTarget)
        Dim binWriter As New BinaryWriter(File.Open(sTarget, FileMode.Create, FileAccess.Write))
        Dim de As Short = 0
        Dim dn As Short = 0
        Dim dh As Short = 0


        Dim sr As New StreamReader(sSource)
        Try
            While True

                Dim sline As String = sr.ReadLine()
                If sline Is Nothing Then
                    Exit While
                End If

                ' A message box pauses the run when the line holds that exact coordinate text;
                ' nothing else changes for that line.
                If sline.Contains("366000,344000") Then MessageBox.Show("Home")
                ' Columns 3, 4 and 5 each get their own origin offset (-100, 60, -50) before being
                ' packed.
                de = (CompressdShort(getCSVFieldN(3, sline, ","), -100))
                dn = (CompressdShort(getCSVFieldN(4, sline, ","), 60))
                dh = (CompressdShort(getCSVFieldN(5, sline, ","), -50))

                binWriter.Write(de)
                binWriter.Write(dn)
                binWriter.Write(dh)


            End While
        Finally
            ' The Finally block closes both streams even when a conversion throws, so the partly
            ' written target is released.
            sr.Close()
            binWriter.Close()
        End Try

    End Sub

    Private Sub LinkLabel4_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel4.LinkClicked
        Dim sAsciiGrid As String = InputBox("Ascii Corrections", "", "c:\temp\OSTN15_OSGM15_DataFile.txt")
        If sAsciiGrid = "" Then Exit Sub
        ' The output sits beside the source under the same base name with a .TRN extension.
        Dim sTarget As String = Path.ChangeExtension(sAsciiGrid, ".TRN")
        GenerateCompressedCorrectionFile(sAsciiGrid, sTarget)
        MessageBox.Show("done")
    End Sub
#End Region

    ''' <summary>
    ''' Shared by the point-cloud routines: set from the prompt in the link handler and read when
    ''' batch files are written and gathered.
    ''' </summary>
    Private _sPotreeAppFolder As String

#Region "Update GALMEREX Forms"

    ''' <summary>
    ''' Rewrites a form definition file in place; all lines are read into memory first, because
    ''' opening the StreamWriter on the same path truncates it.
    ''' </summary>
    Private Sub UpdateSingleGALMEREXForm(ByVal sFORM As String)
        Dim sLines As String() = File.ReadAllLines(sFORM)
        Dim bMHReplace As Boolean = False
        For Each sLine In sLines
            If sLine.Contains("Asset Referencing Section") Then
                bMHReplace = True
            End If
        Next
        ' Ensures the CoverLevel field is written once, just before the first field definition
        ' line, unless that line is itself CoverLevel; the flag clears at the first field line
        ' either way.
        Dim bIns As Boolean = True

        Dim sw As New StreamWriter(sFORM)
        Dim sRef As String = Path.GetFileNameWithoutExtension(sFORM)
        Dim baddedPhoto As Boolean = False

        For Each sLine In sLines
            ' Any line containing " Section" is blanked and so dropped by the final write check.
            If sLine.Contains(" Section") Then sLine = ""
            If sLine.StartsWith("{FieldName") Then
                If bIns Then If Not sLine.Contains("CoverLevel") Then sw.WriteLine("{FieldName:""CoverLevel"",FieldType:""Numeric"",Default:""!Z"",FieldLength:""10""},")
                bIns = False

            End If
            If sLine.Contains("""GPS_REF""") Then sLine = ""
            ' These fields are replaced by fixed definitions; the quotes in each test keep, for
            ' example, "LENGTH" from matching a COVER_LENGTH line.
            If sLine.Contains("""SUPP_REF""") Then sLine = "{FieldName:""SUPP_REF"",FieldType:""Text"",Mandatory:""True"",Default:""MHRef-AUTOINC.TXT"",FieldLength:""13""},"
            If sLine.Contains("""STATUS""") Then sLine = "{FieldName:""STATUS"",FieldDesc:""-HIDE"",FieldType:""List"",ListEntries:""Confirmed"",Default:""Confirmed""},"
            If sLine.Contains("""DOWNSTREAM""") Then sLine = "{FieldName:""DOWNSTREAM"",FieldDesc:""-HIDE"",FieldType:""Text"",FieldLength:""100""},"
            If sLine.Contains("""INVERT_LEV""") Then sLine = "{FieldName:""INVERT_LEV"",FieldDesc:""-HIDE"",FieldType:""Numeric"",Default:""0.00"",FieldLength:""10"",FieldDecimals:""2"",Max:""10""},"
            ' Defaults point to per-form list files named from the form's base name, so for form
            ' MH01.JSN the OWNER field gets "MH01-OWNER.TXT".
            If sLine.Contains("""SYSTEM_TYP""") Then sLine = pelritoUtils.ReplaceJSONfield("Default", sRef + "-SYSTEM_TYP.TXT", sLine)
            If sLine.Contains("""LOC_TY_CO""") Then sLine = pelritoUtils.ReplaceJSONfield("Default", sRef + "-LOC_TY_CO.TXT", sLine)
            If sLine.Contains("""STRATEGIC""") Then sLine = pelritoUtils.ReplaceJSONfield("Default", sRef + "-STRATEGIC.TXT", sLine)
            If sLine.Contains("""OWNER""") Then sLine = pelritoUtils.ReplaceJSONfield("Default", sRef + "-OWNER.TXT", sLine)
            If sLine.Contains("""CONSTR_YR""") Then sLine = pelritoUtils.ReplaceJSONfield("Default", sRef + "-CONSTR_YR.TXT", sLine)
            If sLine.Contains("""MH_CONTUC""") Then sLine = pelritoUtils.ReplaceJSONfield("Default", sRef + "-MH_CONTUC.TXT", sLine)
            If sLine.Contains("""COVER_WIDT""") Then sLine = pelritoUtils.ReplaceJSONfield("Default", sRef + "-COVER_WIDT.TXT", sLine)
            If sLine.Contains("""COVER_LENGTH""") Then sLine = pelritoUtils.ReplaceJSONfield("Default", sRef + "-COVER_LENGTH.TXT", sLine)
            If sLine.Contains("""WIDTH""") Then sLine = pelritoUtils.ReplaceJSONfield("Default", sRef + "-WIDTH.TXT", sLine)
            If sLine.Contains("""LENGTH""") Then sLine = pelritoUtils.ReplaceJSONfield("Default", sRef + "-LENGTH.TXT", sLine)
            If sLine.Contains("""CHAM_WIDT""") Then sLine = pelritoUtils.ReplaceJSONfield("Default", sRef + "-CHAM_WIDT.TXT", sLine)
            If sLine.Contains("""CHAM_LENGT""") Then sLine = pelritoUtils.ReplaceJSONfield("Default", sRef + "-CHAM_LENGT.TXT", sLine)
            If sLine.Contains("""COVER_SHAP""") Then sLine = pelritoUtils.ReplaceJSONfield("Default", sRef + "-COVER_SHAP.TXT", sLine)
            If sLine.Contains("""COVER_DUTY""") Then sLine = pelritoUtils.ReplaceJSONfield("Default", sRef + "-COVER_DUTY.TXT", sLine)
            ' The misspelled field is renamed after its default is set, so both the list file and
            ' the field name use MANUFACTUR.
            If sLine.Contains("""MANFACTER""") Then
                sLine = pelritoUtils.ReplaceJSONfield("Default", sRef + "-MANUFACTUR.TXT", sLine)
                sLine = sLine.Replace("MANFACTER", "MANUFACTUR")
            End If
            If sLine.Contains("""NO_OF_LAND""") Then sLine = pelritoUtils.ReplaceJSONfield("Default", sRef + "-NO_OF_LAND.TXT", sLine)
            If sLine.Contains("""ORIGIN_DAT""") Then sLine = pelritoUtils.ReplaceJSONfield("Default", sRef + "-ORIGIN_DAT.TXT", sLine)

            If sLine.Contains("""PHOTO""") Then baddedPhoto = True
            ' Photo and sketch fields go in just before a line that is exactly "]", unless a
            ' quoted PHOTO field was seen earlier in the file.
            If sLine = "]" And Not baddedPhoto Then
                sw.WriteLine("{FieldName:""Photo"",FieldType:""List"",ListEntries:""!RECENTPHOTOS""},")
                sw.WriteLine("{FieldName:""Photo2"",FieldType:""List"",ListEntries:""!RECENTPHOTOS""},")
                sw.WriteLine("{FieldName:""Photo3"",FieldType:""List"",ListEntries:""!RECENTPHOTOS""},")
                sw.WriteLine("{FieldName:""Photo4"",FieldType:""List"",ListEntries:""!RECENTPHOTOS""},")
                sw.WriteLine("{FieldName:""SKETCH"",FieldDesc:""Markup Photo"",FieldType:""Sketch""},")

            End If


            ' Blanked and originally empty lines are both left out of the rewritten file.
            If sLine <> "" Then
                sw.WriteLine(sLine)
            End If
        Next
        sw.Close()

    End Sub

    ''' <summary>
    ''' Processes every .JSN file directly in the folder, not in subfolders, and reports once when
    ''' all are done.
    ''' </summary>
    Private Sub UpdateGALMEREXForms(ByVal sFolder As String)
        Dim sFiles As String() = Directory.GetFiles(sFolder, "*.JSN")
        For Each sF In sFiles
            UpdateSingleGALMEREXForm(sF)
        Next
        MessageBox.Show("done")
    End Sub
    Private Sub LinkLabel5_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel5.LinkClicked
        UpdateGALMEREXForms("C:\Users\jsmith\Documents\Daldarix\CUSTOMERSETUPS\GALMEREX Daldarix\Forms")
    End Sub
#End Region


#Region "Build BRIRERA Archive"

    Private Sub sFindBlockDetails(ByVal sFolder As String, ByVal sline As String, ByRef sProgramme As String, ByRef sMOA As String, ByRef sArea As String, ByRef sFinishDate As String, ByRef sPatroller As String, ByRef sManager As String, ByRef sURL As String)

    End Sub
    ''' <summary>
    ''' Returns True only when a CSV line matches; either way it sets programme, block number and
    ''' URL, and it sets MO, area and manager only on a match. Patroller and finish date are never
    ''' assigned here.
    ''' </summary>
    Private Function doFindBlockDetails(ByVal sFolder As String, ByVal sFullBlock As String, ByRef sProgramme As String, ByRef sBlockName As String, ByRef sMO As String, ByRef sArea As String, ByRef sFinishDate As String, ByRef sPatroller As String, ByRef sManager As String, ByRef sURL As String)
        Dim sUsedProgrammeName As String = ""
        Dim sNumber As String = ""
        sBlockName = sFullBlock
        ' The offsets skip each prefix plus one following character, so "MV Inventory 156 HC
        ' North" leaves "156 HC North".
        If sFullBlock.StartsWith("MV Hazard") Then
            sBlockName = sFullBlock.Substring(10)
            sUsedProgrammeName = "MV Hazard"
        End If
        If sFullBlock.StartsWith("MV Inventory") Then
            sBlockName = sFullBlock.Substring(13)
            sUsedProgrammeName = "MV Inventory"
        End If
        ' The number is the trimmed text before the last "HC"; "156 HC North" gives "156". An "HC"
        ' at index 0, or none at all, leaves the number empty and skips the CSV search.
        Dim i As Integer = sBlockName.LastIndexOf("HC")
        If i > 0 Then
            sNumber = sBlockName.Substring(0, i).Trim()
        End If

        If sNumber = "" Then

        Else
            Dim sCSVs As String() = Directory.GetFiles(sFolder, "*.csv")
            For Each sCSV In sCSVs
                Dim sLines As String() = File.ReadAllLines(sCSV)
                For Each sline As String In sLines
                    ' Only the first line across all CSVs that holds the number as a whole field
                    ' is used. With neither prefix, the programme name is empty, and Contains("")
                    ' matches any such line.
                    If sline.Split(","c).Contains(sNumber) And sline.Contains(sUsedProgrammeName) Then
                        sProgramme = sUsedProgrammeName
                        sBlockName = sNumber
                        sMO = getCSVField(4, sline, ",")
                        sArea = getCSVField(11, sline, ",")
                        sManager = getCSVField(13, sline, ",")
                        ' The URL is the full block name with each space turned into an
                        ' underscore, for example "MV_Inventory_156_HC_North".
                        sURL = sFullBlock.Replace(" ", "_")
                        Return True

                    End If
                Next
            Next
        End If
        sProgramme = sUsedProgrammeName
        sBlockName = sNumber
        sURL = sFullBlock.Replace(" ", "_")
        Return False


    End Function
    ''' <summary>
    ''' Turns ArchiveList.txt into "OCR Archive List.TXT", one comma-separated row of eight columns
    ''' per listed block, matched or not.
    ''' </summary>
    Private Sub BuildBRIRERAArchive(ByVal sFolder As String)
        Dim sBlocks As String() = System.IO.File.ReadAllLines(sFolder + "\ArchiveList.txt")
        Dim swfolder As String = sFolder + "\OCR Archive List.TXT"
        Dim sw As New StreamWriter(swfolder)
        For Each sFullBlock As String In sBlocks
            Dim sProgramme As String = ""
            Dim sMOA As String = ""
            Dim sArea As String = ""
            Dim sFinishDate As String = ""
            Dim sPatroller As String = ""
            Dim sManager As String = ""
            Dim sURL As String = ""
            Dim sBlock As String = ""

            ' Both branches are empty, so a block with no CSV match still gets a row holding its
            ' programme, number and URL, with the other columns blank.
            If doFindBlockDetails(sFolder, sFullBlock, sProgramme, sBlock, sMOA, sArea, sFinishDate, sPatroller, sManager, sURL) Then

            Else

            End If


            ' Finish date and patroller stay empty in every row, since doFindBlockDetails never
            ' fills them.
            Dim sentry As String = sProgramme + "," + sBlock + "," + sMOA + "," + sArea + "," + sFinishDate + "," + sPatroller + "," + sManager + "," + sURL
            sw.WriteLine(sentry)


        Next
        sw.Close()
    End Sub

#End Region

End Class
