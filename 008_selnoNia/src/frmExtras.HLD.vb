' Holds one-off maintenance tools for JFL files and portal folders, each started from a link label
' that asks for paths with InputBox, calls a worker routine and then shows a completion message.
' Workers read whole files with ReadAllLines, pick values with ExtractJSONfield and rebuild lines
' with UpdateJSONField or mkJSONpair. One chain splits HLD features by enclosing area and recodes
' them. Another joins trench polylines end to end within a 0.01 tolerance. Scheme remapping
' renames job headers with a fixed ten-character suffix, which the extents export later strips by
' length.
Imports System.IO
Imports Rebex.Net
Imports fenveNia.pelritoMaths
Imports fenveNia.pelritoUtils
Imports fenveNia.JFLtoASCII
Imports fenveNia.JFLtoGeoJSON
Imports fenveNia.CoordTransform
Imports fenveNia.dataConnections
Imports fenveNia.pelritoConversions
Imports fenveNia.pelritoCoreTransforms
Imports selnoNia.frmBatchDT
Imports selnoNia.basExtras
Imports selnoNia.basAsBuilt
Imports selnoNia.basEPNtoJFL
Imports selnoNia.basCivilCad
Imports selnoNia.basTransforms
Imports selnoNia.basLR2
Imports selnoNia.basReports
Imports selnoNia.basProfessionals
Imports selnoNia.basJFLReader
Imports selnoNia.basHEjobs
Imports selnoNia.basNRJFLinspector
Imports selnoNia.basTopoDOT
Imports selnoNia.basBOQ
Imports selnoNia.basIncrements
Imports selnoNia.basJWR
Imports selnoNia.basJFLtoSHP

Partial Public Class frmExtras
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds one comma-separated line per non-field user. Each subfolder of the root is treated as
    ''' a company, and each .txt file in its K-Users subfolder as one user, with the file name
    ''' giving the user name.
    ''' </summary>
    Private Function CompileUserActivityReport(sTXT As String, sRootFolder As String)
        Dim sFolder = Directory.GetDirectories(sRootFolder)
        ' The StreamWriter creates or overwrites the report. Because the handler places the report
        ' inside the root folder, it is a file and is never picked up by the GetDirectories scan
        ' above.
        Dim oWriter As New StreamWriter(sTXT)
        For Each dir As String In sFolder
            Dim sCompanyName = Path.GetFileName(dir)
            Dim sUserfolder = dir & "\K-Users"
            ' Companies without a K-Users folder are skipped silently and add nothing to the
            ' report.
            If Not Directory.Exists(sUserfolder) Then
                Continue For
            End If

            Dim sUsers = Directory.GetFiles(sUserfolder, "*.txt")
            For Each sUserName In sUsers
                Dim sName = Path.GetFileNameWithoutExtension(sUserName)
                ' Each value is read from that user's file through GetSetting. Users whose ROLE is
                ' exactly "Field" are left out of the report.
                Dim sRole = GetSetting("ROLE", sUserName)
                If sRole = "Field" Then Continue For

                Dim sEmail = GetSetting("EMAIL", sUserName)
                Dim sLogin = GetSetting("LastLogin", sUserName)
                ' Columns are company, name, email, role, last login. Values are joined without
                ' quoting.
                Dim sLine = sCompanyName & "," & sName & "," & sEmail & "," & sRole & "," & sLogin
                oWriter.WriteLine(sLine)
            Next
        Next
        oWriter.Close()
    End Function

    Private Sub LinkLabel42_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel42.LinkClicked
        Dim sRootFolder = InputBox("Enter Source Folder", , "C:\DaldaRix\Docs\Webdata")
        If sRootFolder = "" Then Exit Sub
        CompileUserActivityReport(sRootFolder & "\k-PortalUserReport.txt", sRootFolder)
        MessageBox.Show("done")
    End Sub

    Private Sub CopyAllImagesReferencedImages(sSourceJFL As String, sFolder As String)
        ' Image attribute values are relative paths, resolved against the folder that holds the
        ' JFL. Each file is copied to the same relative name under sFolder.
        Dim sLines = System.IO.File.ReadAllLines(sSourceJFL)
        Dim sJFLFolder = Path.GetDirectoryName(sSourceJFL)
        Dim iCount = 0
        For Each sLine In sLines
            Dim sClass = ExtractJSONfield("_CLASS", sLine)
            ' Lines without a _CLASS value, such as the job header, are not treated as features.
            If sClass = "" Then Continue For
            Dim sAttribNames = ExtractJSONFieldNames(sLine)
            For Each sAttribname In sAttribNames
                Dim sAttribValue = ExtractJSONfield(sAttribname, sLine)
                ' Every attribute is scanned, not just known photo fields. Any value ending in
                ' .jpg in any letter case counts as an image reference.
                If sAttribValue.ToUpper.EndsWith(".JPG") Then
                    Dim sOldJPGpath = sJFLFolder & "\" & sAttribValue
                    Dim sNwJPGpath = sFolder & "\" & sAttribValue
                    Debug.Print(sOldJPGpath & " to " & sNwJPGpath)
                    CopyFile(sOldJPGpath, sNwJPGpath)
                End If
            Next

        Next

    End Sub
    Private Sub LinkLabel43_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel43.LinkClicked
        Dim sSourceJFL = InputBox("Enter Source JFL", , "C:\rubbish\NR\IxraTro\JFL report-637441578570138750.JFL")
        If sSourceJFL = "" Then Exit Sub
        Dim sSourceFolder = InputBox("Enter Source Folder", , "C:\rubbish\NR\IxraTro\Images")
        If sSourceFolder = "" Then Exit Sub

        CopyAllImagesReferencedImages(sSourceJFL, sSourceFolder)
        MessageBox.Show("done")
    End Sub

    ''' <summary>
    ''' Lists each referenced .jpg that is missing beside the JFL in Report.TXT, one per line, and
    ''' returns how many there were. A file referenced twice is counted twice.
    ''' </summary>
    Private Function CheckForMissingImages(sSourceJFL As String) As Integer
        Dim sLines = System.IO.File.ReadAllLines(sSourceJFL)
        Dim sJFLFolder = Path.GetDirectoryName(sSourceJFL)
        Dim sTXT = sJFLFolder & "\Report.TXT"
        ' The report is always created, even when nothing is missing, and any earlier Report.TXT
        ' is overwritten.
        Dim oWrite As New StreamWriter(sTXT)
        Dim iCount = 0
        Dim iTotalCount = 0
        For Each sLine In sLines
            Dim sClass = ExtractJSONfield("_CLASS", sLine)
            If sClass = "" Then Continue For
            Dim sAttribNames = ExtractJSONFieldNames(sLine)
            For Each sAttribname In sAttribNames
                Dim sAttribValue = ExtractJSONfield(sAttribname, sLine)
                If sAttribValue.ToUpper.EndsWith(".JPG") Then
                    Dim sJPGpath = sJFLFolder & "\" & sAttribValue
                    If Not File.Exists(sJPGpath) Then
                        oWrite.WriteLine(sAttribValue)
                        iCount = iCount + 1
                    End If

                End If
            Next
        Next
        oWrite.Close()

        Return iCount
    End Function

    Private Sub LinkLabel44_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel44.LinkClicked
        Dim sSourceJFL = InputBox("Enter Source JFL", , "C:\rubbish\NR\IxraTro\JFL report.JFL")
        If sSourceJFL = "" Then Exit Sub

        Dim iCount = CheckForMissingImages(sSourceJFL)
        MessageBox.Show("done " & iCount & "missing")
    End Sub

    ''' <summary>
    ''' Recomputes the lat/long attributes of a feature from its _GEOM easting/northing with
    ''' quickENtoLatLng.
    ''' </summary>
    Private Function FixLatLngAttributes(sSourceJFL As String, sDestJFL As String, sLatField As String, sLngField As String)
        Dim sLines = File.ReadAllLines(sSourceJFL)
        Dim oWrite As New StreamWriter(sDestJFL)
        Dim oConverter As New JFLtoASCII
        ' Only lines that have both fields and meet the condition below are written to sDestJFL.
        ' Any line failing either test, the header included, is left out of the output.
        For Each sLine In sLines
            Dim sLat = ExtractJSONfield(sLatField, sLine)
            Dim sLng = ExtractJSONfield(sLngField, sLine)
            Dim sJobName = ExtractJSONfield("jobname", sLine)
            If sLat <> "" And sLng <> "" Then
                ' A record is redone when its two fields hold the same text, or when its jobname
                ' is "coodfix".
                If sLat = sLng Or sJobName = "coodfix" Then
                    Dim sGEOM = ExtractJSONfield("_GEOM", sLine)
                    Dim pt As New dPT3d(sGEOM)
                    Dim ptLatLng = oConverter.quickENtoLatLng(pt)
                    ' The converted Y goes into the field passed as sLatField and X into
                    ' sLngField, each with nine decimals. Because the handler passes X_ETRF89 as
                    ' the lat field, X_ETRF89 receives Y and Y_ETRF89 receives X.
                    sLine = UpdateJSONField(sLatField, ptLatLng.Y.ToString("0.000000000"), sLine)
                    sLine = UpdateJSONField(sLngField, ptLatLng.X.ToString("0.000000000"), sLine)
                    oWrite.WriteLine(sLine)
                End If
            End If
        Next
        oWrite.Close()
    End Function

    Private Sub LinkLabel45_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel45.LinkClicked
        Dim sSourceJFL = InputBox("Enter Source JFL", , "C:\rubbish\Norvevo\JFL report-637487223659629446.JFL")
        If sSourceJFL = "" Then Exit Sub
        ' Output always goes to Redone.JFL next to the source, replacing any earlier run.
        Dim sDestJFL = Path.GetDirectoryName(sSourceJFL) & "\Redone.JFL"
        FixLatLngAttributes(sSourceJFL, sDestJFL, "X_ETRF89", "Y_ETRF89")
        MessageBox.Show("done")
    End Sub

    Private Sub LinkLabel46_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel46.LinkClicked

    End Sub

    ''' <summary>
    ''' Writes each allowed feature into a file named after the ACarea polygon that encloses it.
    ''' Features with no enclosing area are dropped. If the source has no areas, the method returns
    ''' after the old outputs have been cleared.
    ''' </summary>
    Private Sub SplitAndRecodeHLD(sSourceJFL As String, sTargetFolder As String)

        ' Outputs are built with AppendAllText, so existing .jfl files must be removed first, or a
        ' rerun would duplicate every feature.
        pelritoUtils.DeleteFiles(sTargetFolder, "*.jfl")
        Dim sLines = File.ReadAllLines(sSourceJFL)
        Dim sAreas = ExtractHLDAreas(sLines)

        ' The check is a substring test on this comma-joined list, so any class that appears
        ' inside it passes, for example "Trench" or "Cabinet" as well as the full names.
        Dim sAllowedTypes = "Pot,Trench3,CabinetActive,CabinetCDC,CabinetCoverage,ChamberFW2"
        Dim sJobName = Path.GetFileNameWithoutExtension(sSourceJFL)
        If sAreas.Count = 0 Then Exit Sub
        Dim iCount As Integer = 0
        For Each sLine In sLines
            Dim sClass = ExtractJSONfield("_CLASS", sLine)
            Dim sGEOM = ExtractJSONfield("_GEOM", sLine)
            If sClass <> "" And sAllowedTypes.Contains(sClass) Then
                Dim sArea = FindEncloseingArea(sGEOM, sAreas)
                If sArea <> "" Then
                    Dim sAreaname = ExtractJSONfield("name", sArea)
                    Dim sNewHLDline = RecodeHLDLine(sAreaname, sLine)
                    ' The area's name attribute is both the output file name and the job segment
                    ' of the new _FOID. Features from several areas are interleaved into separate
                    ' files in source order.
                    Dim sOutFile = sTargetFolder & "\" & sAreaname & ".JFL"
                    ' Each record is followed by a comma and a newline. The output files get no
                    ' header line.
                    File.AppendAllText(sOutFile, sNewHLDline & "," & Environment.NewLine)
                    ' An active cabinet produces a second record. Replacing "cabinets" with
                    ' "chambers" turns both the class CD-cabinets and the FOID segment into their
                    ' chamber form. For example, CD-A-cabinets-7 becomes CD-A-chambers-7.
                    If sClass = "CabinetActive" Then
                        Dim sChamber = sNewHLDline.Replace("cabinets", "chambers")
                        File.AppendAllText(sOutFile, sChamber & "," & Environment.NewLine)
                    End If
                End If

            End If
            iCount = iCount + 1
            Debug.WriteLine(iCount)
        Next
    End Sub

    ''' <summary>
    ''' Only lines with _CLASS "ACarea" and type "acarea" become areas. The whole line is kept, so
    ''' the caller can read both _GEOM and name from it.
    ''' </summary>
    Private Function ExtractHLDAreas(sLines() As String) As List(Of String)
        Dim sAreas As New List(Of String)
        For Each sLine In sLines
            Dim sClass = ExtractJSONfield("_CLASS", sLine)
            If sClass = "ACarea" Then
                Dim sType = ExtractJSONfield("type", sLine)
                If sType = "acarea" Then
                    sAreas.Add(sLine)
                End If
            End If
        Next
        Return sAreas
    End Function

    ''' <summary>
    ''' Returns the line of the first area, in file order, whose polygon contains the feature, or ""
    ''' when none does. With overlapping areas, the earlier one wins.
    ''' </summary>
    Private Function FindEncloseingArea(sGEOM As String, sAreas As List(Of String)) As String
        Dim pt As New dPT3d(sGEOM)
        ' A linestring is located by its midpoint along the polyline rather than its first vertex,
        ' so a trench is assigned by where most of it lies. Other geometries use the point parsed
        ' from _GEOM.
        If sGEOM.StartsWith("LINESTRING") Then
            Dim sPts As New List(Of dPT3d)
            WKTtoPTS(sGEOM, sPts)
            pt = PolyLineMidPoint(sPts)
        End If
        For Each sArea In sAreas
            Dim sGEOM1 = ExtractJSONfield("_GEOM", sArea)
            Dim sPTS1 As New List(Of dPT3d)
            WKTtoPTS(sGEOM1, sPTS1)
            If PointInActualPolygon(pt, sPTS1) Then Return sArea
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Builds a new three-field record (_FOID, _CLASS, _GEOM) and drops every other attribute.
    ''' sJobName receives the area name from SplitAndRecodeHLD.
    ''' </summary>
    Private Function RecodeHLDLine(sJobName As String, sHLDLine As String) As String
        Dim sClass = ExtractJSONfield("_CLASS", sHLDLine)
        Dim sGEOM = ExtractJSONfield("_GEOM", sHLDLine)
        Dim sId = ExtractJSONfield("id", sHLDLine)
        If sClass = "Pot" Then
            sClass = "CD-pots"
        ElseIf sClass = "CabinetActive" Then
            sClass = "CD-cabinets"
        ElseIf sClass = "CabinetCDC" Then
            sClass = "CD-cabinets"
        ElseIf sClass = "CabinetCoverage" Then

        ElseIf sClass = "ChamberFW2" Then
            sClass = "CD-chambers"
        ElseIf sClass.StartsWith("Trench") Then
            sClass = "CD-trenches"
        End If
        ' A missing id only shows a message. The record is still produced, with an FOID ending in
        ' "-".
        If sId = "" Then MessageBox.Show("Problem:" & sHLDLine)
        ' For example, a Pot with id 12 in area North gives CD-North-pots-12, because the "CD-"
        ' prefix is removed from the class for the middle segment.
        Dim sFOID = "CD-" + sJobName + "-" + sClass.Replace("CD-", "") + "-" + sId

        Dim sLine = "{"
        sLine = sLine & mkJSONpair("_FOID", sFOID) & ","
        sLine = sLine & mkJSONpair("_CLASS", sClass) & ","
        sLine = sLine & mkJSONpair("_GEOM", sGEOM) & ","

        ' Trims the trailing comma left by the last pair before closing the brace.
        sLine = sLine.Trim(",") & "}"

        Return sLine
    End Function

    Private Sub LinkLabel47_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel47.LinkClicked
        Dim sSourceJFL = InputBox("Enter Source JFL", , "C:\rubbish\QuaviNix\HLDsource\Stroud\Stround.jfl")
        If sSourceJFL = "" Then Exit Sub
        Dim sTargetFolder = InputBox("Enter Target Folder ", , "C:\rubbish\QuaviNix\HLDsource\Stroud\Processed")
        If sTargetFolder = "" Then Exit Sub
        Dim sTargetFolder2 = InputBox("Enter Target Folder ", , "C:\rubbish\QuaviNix\HLDsource\Stroud\Processed2")
        If sTargetFolder2 = "" Then Exit Sub

        ' The source JFL prompt is not used by this action. Only the two folders reach
        ' MergeTrenchLinesFolder.
        MergeTrenchLinesFolder(sTargetFolder, sTargetFolder2)
        MessageBox.Show("done")
    End Sub

    ''' <summary>
    ''' Joins trench polylines that share an endpoint into longer lines and writes the result to
    ''' sJFL2. Non-trench lines come first in their original order, followed by the merged trenches.
    ''' </summary>
    Private Sub MergeTrenchLines(sJFL As String, sJFL2 As String)
        Dim sLines = File.ReadAllLines(sJFL).ToList
        Dim sTrenches As New List(Of String)
        Dim sOthers As New List(Of String)
        For Each sLine In sLines
            Dim sClass = ExtractJSONfield("_CLASS", sLine)
            ' Any class containing "trench" in any letter case is merged. The header and all other
            ' lines go to sOthers unchanged.
            If sClass.ToLower.Contains("trench") Then
                sTrenches.Add(sLine)
            Else
                sOthers.Add(sLine)
            End If
        Next
        Dim iCount As Integer = 0
        ' sTrenches shrinks as lines are absorbed, so the bounds are reread on each pass. sPts1
        ' keeps growing in place until no remaining trench touches either of its ends.
        Do While iCount < sTrenches.Count
            Dim sLine1 = sTrenches(iCount)
            Dim sGEOM1 = ExtractJSONfield("_GEOM", sLine1)
            Dim sPts1 As New List(Of dPT3d)
            WKTtoPTS(sGEOM1, sPts1)
            Dim iInCount = iCount + 1
            Do While iInCount < sTrenches.Count
                If Not iCount = iInCount Then
                    Dim sLine2 = sTrenches(iInCount)
                    Dim sGEOM2 = ExtractJSONfield("_GEOM", sLine2)
                    Dim sPts2 As New List(Of dPT3d)
                    WKTtoPTS(sGEOM2, sPts2)
                    ' MergeLines extends sPts1 in place. The absorbed trench is removed, and its
                    ' attributes are lost; only the first line's attributes survive.
                    If MergeLines(sPts1, sPts2) Then
                        sTrenches.RemoveAt(iInCount)
                        ' After a merge, sPts1 has new endpoints. Resetting to iCount makes the
                        ' next increment restart the scan at iCount + 1, so trenches passed over
                        ' earlier are tested against the new ends.
                        iInCount = iCount
                    End If
                End If
                iInCount = iInCount + 1
            Loop
            Dim sNewGeom = PolyLinetoWKT(sPts1, False)
            ' The merged geometry replaces _GEOM in the first trench's original line.
            Dim sNewLine = UpdateJSONField("_GEOM", sNewGeom, sLine1)
            sTrenches(iCount) = sNewLine
            iCount = iCount + 1
            Debug.WriteLine(iCount & "/" & sTrenches.Count)
        Loop
        sOthers.AddRange(sTrenches)
        File.WriteAllLines(sJFL2, sOthers.ToArray)
    End Sub

    ''' <summary>
    ''' Tries the four end pairings in a fixed order and joins on the first match, reversing lists
    ''' so the shared point ends sPts1 and starts sPts2. For example, with A-B and C-A, both lists
    ''' are reversed to B-A and A-C, giving B-A-C. Both lists are changed in place.
    ''' </summary>
    Private Function MergeLines(ptsLine1 As List(Of dPT3d), ptsLine2 As List(Of dPT3d)) As Boolean
        If isPtEqual(ptsLine1.Last, ptsLine2.First) Then
            AppendLines(ptsLine1, ptsLine2)
            Return True
        ElseIf isPtEqual(ptsLine1.Last, ptsLine2.Last) Then
            ptsLine2.Reverse()
            AppendLines(ptsLine1, ptsLine2)
            Return True
        ElseIf isPtEqual(ptsLine1.First, ptsLine2.First) Then
            ptsLine1.Reverse()
            AppendLines(ptsLine1, ptsLine2)
            Return True
        ElseIf isPtEqual(ptsLine1.First, ptsLine2.Last) Then
            ptsLine1.Reverse()
            ptsLine2.Reverse()
            AppendLines(ptsLine1, ptsLine2)
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' Starts at index 1 so the shared joining vertex is not duplicated. A one-point second line
    ''' adds nothing.
    ''' </summary>
    Private Sub AppendLines(ptsLine1 As List(Of dPT3d), ptsLine2 As List(Of dPT3d))
        For i = 1 To ptsLine2.Count - 1
            ptsLine1.Add(ptsLine2(i))
        Next
    End Sub

    ''' <summary>
    ''' Endpoints match when their plan distance is 0.01 coordinate units or less. Z is ignored.
    ''' </summary>
    Private Function isPtEqual(pt1 As dPT3d, pt2 As dPT3d) As Boolean
        If GetDist(pt1.X, pt1.Y, pt2.X, pt2.Y) <= 0.01 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Every .JFL in sFolder is merged into a file of the same name in sNewFolder, overwriting it
    ''' if it already exists.
    ''' </summary>
    Private Sub MergeTrenchLinesFolder(sFolder As String, sNewFolder As String)
        Dim sJFLS = Directory.GetFiles(sFolder, "*.JFL")
        For Each sJFL In sJFLS
            Dim sJFL2 = sNewFolder & "\" & Path.GetFileName(sJFL)
            MergeTrenchLines(sJFL, sJFL2)
        Next
    End Sub

    ''' <summary>
    ''' Gathers each distinct non-empty scheme value across all .JFL files in the folder, in order
    ''' of first appearance, and writes one per line.
    ''' </summary>
    Private Sub ExtractUniqueSchemeNames(sSourceFolder As String, sTargetTXT As String)
        Dim sSchemes As New List(Of String)
        Dim sJFLs = Directory.GetFiles(sSourceFolder, "*.JFL")
        For Each sJFL In sJFLs
            Dim sLines = File.ReadAllLines(sJFL)
            For Each sLine In sLines
                Dim sScheme = ExtractJSONfield("scheme", sLine)
                If sScheme = "" Then Continue For
                If sSchemes.IndexOf(sScheme) = -1 Then sSchemes.Add(sScheme)
            Next
        Next
        File.WriteAllLines(sTargetTXT, sSchemes.ToArray)
    End Sub

    Private Sub LinkLabel48_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel48.LinkClicked
        Dim sSourceFolder = InputBox("Enter Source Folder ", , "C:\DaldaRix\Digitiser\JFLQueue\HEuploaded")
        If sSourceFolder = "" Then Exit Sub
        Dim sTargetTxt = InputBox("Enter Target File", , "C:\DaldaRix\Digitiser\JFLQueue\HEuploaded\Schemes.TXT")
        If sTargetTxt = "" Then Exit Sub

        ExtractUniqueSchemeNames(sSourceFolder, sTargetTxt)
        MessageBox.Show("Done")
    End Sub


    ''' <summary>
    ''' Changes one field in a JFL's first line and rewrites the file with all later lines
    ''' unchanged. It does nothing if the file is absent or the first line does not start with
    ''' "{Name".
    ''' </summary>
    Private Sub UpdateJobHeaderComponet(sJFL As String, sField As String, sFieldVal As String)
        If Not System.IO.File.Exists(sJFL) Then Exit Sub
        Dim sLines = System.IO.File.ReadAllLines(sJFL)
        Dim sJFLheader = sLines(0)
        If Not sJFLheader.StartsWith("{Name") Then Exit Sub
        ' Name is removed and put back at the front, because the "{Name" check above depends on it
        ' staying first. For example, {Name:"a",X:"1"} becomes {Name:"b",X:"1"} after the braces
        ' are stripped and rebuilt.
        If sField = "Name" Then
            sJFLheader = RemoveJSONfield(sField, sJFLheader)
            sJFLheader = "{" & mkJSONpair("Name", sFieldVal) & "," & sJFLheader.Replace("{", "").Trim(",")
        Else
            sJFLheader = ReplaceJSONfield(sField, sFieldVal, sJFLheader)
        End If

        Dim oWrite As IO.StreamWriter, iCount As Integer
        ' Reopening the same path truncates the file, which is safe only because every line is
        ' already held in sLines.
        oWrite = New IO.StreamWriter(sJFL)
        oWrite.WriteLine(sJFLheader)
        iCount = 0
        For Each sLine In sLines
            If iCount > 0 Then oWrite.WriteLine(sLine)
            iCount = iCount + 1
        Next
        oWrite.Close()
    End Sub

    ''' <summary>
    ''' The lookup file is tab-separated, with the new name in column 0 and the old scheme in column
    ''' 1. The first row whose old scheme matches wins, and "" is returned when none does.
    ''' </summary>
    Private Function LookupScheme(sOldScheme As String, sLookups As List(Of String))
        For Each sCSV In sLookups
            If getCSVField(1, sCSV, vbTab) = sOldScheme Then
                Return getCSVField(0, sCSV, vbTab)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Copies each JFL into Remapped with its header Name set to the looked-up scheme, or into
    ''' Unmapped when there is no lookup match. Files without any scheme value are copied to neither
    ''' folder.
    ''' </summary>
    Private Sub ApplySchmeAsProject(sSourceFolder As String, sLookup As String)
        Dim sLookups = File.ReadAllLines(sLookup).ToList
        Dim sJFLs = Directory.GetFiles(sSourceFolder, "*.JFL")
        Dim sOKFolder = sSourceFolder & "\Remapped"
        Dim sBadFolder = sSourceFolder & "\Unmapped"
        Directory.CreateDirectory(sOKFolder)
        Directory.CreateDirectory(sBadFolder)
        For Each sJFL In sJFLs
            Dim sLines = File.ReadAllLines(sJFL)
            Dim iCount = 0
            For Each sLine In sLines
                Dim sScheme = ExtractJSONfield("scheme", sLine)
                ' Only the first line carrying a scheme decides the file's fate. The Exit For
                ' below stops after that line.
                If sScheme = "" Then Continue For
                Dim sNewScheme As String = LookupScheme(sScheme, sLookups)
                If sNewScheme <> "" Then
                    ' "&" is stored as "%26" in the header name, and a fixed ten-character suffix
                    ' is appended. ExtractSchemeExtents later reverses both steps.
                    sNewScheme = sNewScheme.Replace("&", "%26").Trim
                    sNewScheme = sNewScheme & "-01Jan2021"
                    Dim sTarget = sOKFolder & "\" & Path.GetFileName(sJFL)
                    CopyFile(sJFL, sTarget)
                    UpdateJobHeaderComponet(sTarget, "Name", sNewScheme)
                Else
                    Dim sTarget = sBadFolder & "\" & Path.GetFileName(sJFL)
                    CopyFile(sJFL, sTarget)
                End If
                Exit For
            Next
        Next
    End Sub

    Private Sub LinkLabel49_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel49.LinkClicked
        Dim sSourceFolder = InputBox("Enter Source Folder ", , "C:\DaldaRix\Digitiser\JFLQueue")
        If sSourceFolder = "" Then Exit Sub
        Dim sLookupFile = InputBox("Enter Comparison File", , "C:\DaldaRix\Digitiser\JFLQueue\Lookup.TXT")
        If sLookupFile = "" Then Exit Sub

        ApplySchmeAsProject(sSourceFolder, sLookupFile)
        MessageBox.Show("Done")
    End Sub

    Private Sub LinkLabel50_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel50.LinkClicked
        Dim sp1 = InputBox("Enter P1", , "364529.731,345028.394")
        If sp1 = "" Then Exit Sub
        Dim sp2 = InputBox("Enter P2", , "364527.868,345010.889")
        If sp2 = "" Then Exit Sub
        ' Both inputs are "easting,northing" text. The bearing from P1 to P2 is converted by
        ' asDegs and shown as a number.
        Dim dBearing = GetBearing(getCSVFieldN(0, sp1, ","), getCSVFieldN(1, sp1, ","), getCSVFieldN(0, sp2, ","), getCSVFieldN(1, sp2, ","))
        MessageBox.Show(CStr(asDegs(dBearing)))
    End Sub

    ''' <summary>
    ''' Scans a region list in which lines beginning with a quote and "$" start a region. It returns
    ''' the region most recently started before the first line that contains the scheme name, or ""
    ''' if the name never appears.
    ''' </summary>
    Private Function FindHERegion(sSchmeName As String, sRegionList As String)
        Dim sLastRegionName = ""
        ' Turns the header encoding back into "&" so the name matches the plain text in the list.
        sSchmeName = sSchmeName.Replace("%26", "&")
        Dim sLines = File.ReadAllLines(sRegionList)
        For Each sLine In sLines
            If sLine.StartsWith("""$") Then
                ' The region name is the header line stripped of quotes, "$" and commas.
                sLastRegionName = sLine.Replace("""", "").Replace("$", "").Replace(",", "")
            End If
            If sLine.Contains(sSchmeName) Then Return sLastRegionName
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Writes one SchemeDetails record per job file, each a straight two-point line from the job's
    ''' first feature to its last, under a fixed header line.
    ''' </summary>
    Private Sub ExtractSchemeExtents(sSourceFolder As String, sNewSchemeJFL As String)
        Dim sJFLs = Directory.GetFiles(sSourceFolder, "*.JFL")
        Dim oWrite As New StreamWriter(sNewSchemeJFL)
        Dim sHeader = "{Name:""SchemeDetailsUpload2"",User:""Uploader"",DateCreated:""21/06/2021"",TimeCreated:""14:53:15"",Project:""LEW schemes"",Company:""FenmeDor""}"
        oWrite.WriteLine(sHeader)
        ' Region lookup always uses this fixed filter file, whatever folder is processed.
        Dim sSchemeIndex = "C:\DaldaRix\Docs\Webdata\FenmeDor\K-SQL-FILTERS.JSON"
        For Each sJFL In sJFLs
            ' Skips the output file itself when it sits in the source folder, as in the handler's
            ' default.
            If sJFL.Contains("Schemes.JFL") Then Continue For
            Dim sLines = File.ReadAllLines(sJFL)

            Dim sSchemeName = ExtractJSONfield("Name", sLines.First)
            ' The start point comes from the line after the header and the end point from the last
            ' line, so each file needs at least two lines.
            Dim sPoint1 = ExtractJSONfield("_GEOM", sLines(1))
            Dim sPoint2 = ExtractJSONfield("_GEOM", sLines.Last)
            Dim pt1 As New dPT3d(sPoint1)
            Dim pt2 As New dPT3d(sPoint2)
            Dim pts As New List(Of dPT3d)
            pts.Add(pt1)
            pts.Add(pt2)
            Dim sGEOM = PolyLinetoWKT(pts, False)
            ' The stored length is the straight distance between the two end points, rounded to
            ' whole units. It is not the length along the route.
            Dim dSchemeLen = CalcTotalLength(pts, False)
            ' Removes the ten-character suffix that ApplySchmeAsProject appended. For example, "A1
            ' Works" plus the suffix comes back as "A1 Works", with FOID HE-SchDet-A1Works.
            If sSchemeName.Length > 10 Then
                sSchemeName = sSchemeName.Substring(0, sSchemeName.Length - 10)
            End If
            Dim sFoid = sSchemeName.Replace(" ", "")
            sFoid = sFoid.Replace("%26", "")
            Dim sRegion As String = FindHERegion(sSchemeName, sSchemeIndex)


            Dim sLine = "{"
            sLine = sLine & mkJSONpair("_CLASS", "SchemeDetails") & ","
            sLine = sLine & mkJSONpair("_FOID", "HE-SchDet-" + sFoid) & ","
            sLine = sLine & mkJSONpair("_GEOM", sGEOM) & ","
            sLine = sLine & mkJSONpair("SchemeName", sSchemeName) & ","
            sLine = sLine & mkJSONpair("SchemeLen", dSchemeLen.ToString("0")) & ","
            sLine = sLine & mkJSONpair("Region", sRegion) & ","
            ' Each record ends with "}," to match the comma-terminated feature lines elsewhere in
            ' this class.
            sLine = sLine.Trim(",") & "},"
            oWrite.WriteLine(sLine)

        Next
        oWrite.Close()

    End Sub
    Private Sub LinkLabel51_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel51.LinkClicked
        Dim sSourceFolder = InputBox("Enter Source Folder ", , "C:\DaldaRix\Digitiser\JFLQueue\Remapped\UPloaded")
        If sSourceFolder = "" Then Exit Sub
        Dim sTargetJFL = InputBox("Enter Comparison File", , "C:\DaldaRix\Digitiser\JFLQueue\Remapped\UPloaded\Schemes.JFL")
        If sTargetJFL = "" Then Exit Sub

        ExtractSchemeExtents(sSourceFolder, sTargetJFL)
        MessageBox.Show("Done")
    End Sub

End Class
