' Adds link-label handlers to the form. Each handler asks for paths and options with InputBox and
' runs a one-off file conversion. The conversions add field entries to per-layer form files, trim
' street geometries to chainage ranges, copy panorama images into export folders, reformat a grid
' text file as CSV, pick out the records around a point into a subset and a tabular dataset, copy
' files by their content, trim to a boundary, and clean up duplicate point records. Most helpers
' read text files one line per record, pull fields with pelritoUtils.ExtractJSONfield or
' getCSVField, and write rebuilt lines to a target file. In this part, each handler works only on
' local variables and files, and runs its helpers in a fixed order.
Imports fenveNia
Imports System.IO
Imports System.Linq
Imports pelritoOLELink.pelritoOLE

Partial Public Class frmExtras
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads each tab-separated mapping line and takes fields 1 and 2 as the layer name and the
    ''' field name. It creates "&lt;layer&gt;.JSN" in the target folder by copying BASE\BASE.TXT if
    ''' the file is missing, then appends one field entry before the closing bracket. The whole form
    ''' file is read and rewritten once per mapping line, so a layer with N fields is rewritten N
    ''' times. A repeated mapping line appends a second identical entry.
    ''' </summary>
    Private Sub ReGenRenbeRiaForms(sSource As String, sTarget As String)
        Dim oLines As List(Of String) = pelritoUtils.ReadAllLines(sSource)
        Dim sBaseForm = sTarget & "\BASE\BASE.TXT"
        Dim sLastLayer As String = ""
        For Each sLine In oLines
            Dim sLayerName As String = pelritoUtils.getCSVField(1, sLine, vbTab)
            Dim sFieldName As String = pelritoUtils.getCSVField(2, sLine, vbTab)
            ' Spaces are removed, so "Road Markings" maps to RoadMarkings.JSN. Two layer names
            ' that differ only in spacing share one file.
            sLayerName = sLayerName.Replace(" ", "")
            Dim sTargetFormTXT = sTarget & "\" & sLayerName & ".JSN"
            If Not File.Exists(sTargetFormTXT) Then
                pelritoUtils.CopyFile(sBaseForm, sTargetFormTXT)
            End If
            Dim sT As String = System.IO.File.ReadAllText(sTargetFormTXT)
            ' Drops the last character on the assumption that it is the closing "]". If the file
            ' ends with a newline, that newline is dropped instead. An empty file makes Substring
            ' throw, because the length becomes -1.
            sT = sT.Substring(0, sT.Length - 1)
            ' Each entry carries a trailing comma, and the "]" is added back after it. After
            ' fields A then B, the file ends "...{FieldName:"A",FieldType:"Text"},", a newline,
            ' "{FieldName:"B",FieldType:"Text"},", a newline, then "]".
            Dim sNewfield As String = "{FieldName:""" & sFieldName & """,FieldType:""Text""}," & Environment.NewLine & "]"
            sT = sT & sNewfield
            System.IO.File.WriteAllText(sTargetFormTXT, sT)
        Next
    End Sub

    Private Sub LinkLabel18_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel18.LinkClicked
        Dim sSource As String = InputBox("Source", "", "D:\rubbish\RenbeRia\Category - Attribute mapping.txt")
        Dim sTarget As String = InputBox("target", "", "D:\rubbish\RenbeRia\Forms")
        ' InputBox returns an empty string on Cancel, so cancelling either prompt stops the run
        ' before any file is touched.
        If sSource = "" Or sTarget = "" Then Exit Sub
        ReGenRenbeRiaForms(sSource, sTarget)
        MessageBox.Show("done")
    End Sub

    ''' <summary>
    ''' Parses the WKT into points, cuts the polyline between the two chainages converted from
    ''' strings, and turns the result back into WKT. An empty string signals failure to the caller
    ''' whenever TrimToChainages gives Nothing.
    ''' </summary>
    Private Function TrimGeom(sGEOM As String, sStartChn As String, sEndChn As String) As String
        Dim dPT3ds As New List(Of pelritoMaths.dPT3d)
        pelritoMaths.WKTtoPTS(sGEOM, dPT3ds)
        Dim dPT3ds1 As List(Of pelritoMaths.dPT3d) = pelritoMaths.TrimToChainages(dPT3ds, pelritoUtils.ToDouble(sStartChn), pelritoUtils.ToDouble(sEndChn))
        If dPT3ds1 Is Nothing Then Return ""
        Return pelritoMaths.PolyLinetoWKT(dPT3ds1, False)
    End Function

    ''' <summary>
    ''' Reads each tab-separated condition row and takes field 0 as the street and fields 3 and 4 as
    ''' the from and to chainages. It finds the asset line whose Linear_Nam equals the street, trims
    ''' that asset's geometry, and writes "street&lt;TAB&gt;WKT" to the target file, which the
    ''' StreamWriter creates or overwrites. Each problem row shows its own blocking message box, so
    ''' a bad input file can raise many dialogs.
    ''' </summary>
    Private Sub ReGenConnectConditions(sSourceCond As String, sSourceJFL As String, sTarget As String)
        Dim sCDS As List(Of String) = pelritoUtils.ReadAllLines(sSourceCond)
        Dim sJFls As List(Of String) = pelritoUtils.ReadAllLines(sSourceJFL)
        Dim ofl As New StreamWriter(sTarget)

        For Each sCD In sCDS
            Dim sStreet As String = pelritoUtils.getCSVField(0, sCD, vbTab)
            Dim sFrom As String = pelritoUtils.getCSVField(3, sCD, vbTab)
            Dim sTo As String = pelritoUtils.getCSVField(4, sCD, vbTab)
            Dim sLineLine As String = ""
            ' The scan does not stop at the first match, so when several assets share a name, the
            ' last one in the file is used.
            For Each sJFL In sJFls
                Dim sAssetName As String = pelritoUtils.ExtractJSONfield("Linear_Nam", sJFL)
                If sAssetName = sStreet Then sLineLine = sJFL
            Next
            ' When no asset matched, sLineLine stays empty, the extracted geometry is empty too,
            ' and the "no geom" message follows.
            Dim sGEOM As String = pelritoUtils.ExtractJSONfield("_GEOM", sLineLine)
            If sGEOM = "" Then MessageBox.Show("no geom ")
            ' Only LINE geometries with both chainages present are trimmed. Any other non-empty
            ' geometry, such as a POINT or a row missing a chainage, gets a message and is still
            ' written untrimmed below.
            If sFrom <> "" And sTo <> "" And sGEOM.StartsWith("LINE") Then
                sGEOM = TrimGeom(sGEOM, sFrom, sTo)
                If sGEOM = "" Then MessageBox.Show("cant trim")
            Else
                MessageBox.Show("cant trim:" & sGEOM)
            End If
            If sGEOM <> "" Then ofl.WriteLine(sStreet & vbTab & sGEOM)
        Next
        ofl.Close()
    End Sub

    Private Sub LinkLabel19_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel19.LinkClicked
        Dim sSource As String = InputBox("Source CondInfo", "", "D:\rubbish\RenbeRia\Condition Data.txt")
        Dim sSourceJFL As String = InputBox("Source Asset JFL", "", "D:\rubbish\RenbeRia\AssetSHP\RawAll.jfl")
        Dim sTarget As String = InputBox("target", "", "D:\rubbish\RenbeRia\Condition Geom.txt")
        If sSource = "" Or sSourceJFL = "" Or sTarget = "" Then Exit Sub
        ReGenConnectConditions(sSource, sSourceJFL, sTarget)
        MessageBox.Show("done")
    End Sub

    ''' <summary>
    ''' Handles one JFL. For each record that has both ImageName and PanoBatch, it builds a source
    ''' folder from the root, the JFL's base name plus the suffix, and field 1 of PanoBatch split on
    ''' "/" with "_panorama" removed and the suffix added. It then copies the single matching
    ''' picture next to the JFL as "&lt;ImageName&gt;.JPG". For example, a JFL Site1\Site1.JFL with
    ''' suffix "-360" and field "Loc_panorama" searches &lt;root&gt;\Site1-360\Loc-360. Every
    ''' outcome goes to report.txt in the JFL's folder, which is overwritten on each run.
    ''' </summary>
    Private Sub FixDCILFileNameMangglingSingleFolder(sJFL As String, sSourceFolder As String, sSuffix As String)
        Dim sLInes() As String = File.ReadAllLines(sJFL)
        Dim sDirName As String = Path.GetDirectoryName(sJFL)
        Dim sJFLName As String = Path.GetFileNameWithoutExtension(sJFL)
        Dim ofl As New System.IO.StreamWriter(sDirName & "\report.txt")
        For Each sLine In sLInes

            Dim sImageFileName = pelritoUtils.ExtractJSONfield("ImageName", sLine)
            Dim sPanoBatch = pelritoUtils.ExtractJSONfield("PanoBatch", sLine)
            ' Records missing either field are skipped without a report line.
            If sImageFileName = "" Or sPanoBatch = "" Then Continue For
            Dim sTargetJPGName As String = sDirName & "\" & sImageFileName & ".JPG"
            ' Existing targets are skipped, so a rerun copies only the images still missing.
            If File.Exists(sTargetJPGName) Then
                ofl.WriteLine("Exists Already:" & sTargetJPGName)
                Continue For
            End If
            Dim sLocationFolder As String = pelritoUtils.getCSVField(1, sPanoBatch, "/")
            sLocationFolder = sLocationFolder.Replace("_panorama", "") & sSuffix
            Dim sSourceBitsFoilder As String = sSourceFolder & "\" & sJFLName & sSuffix & "\" & sLocationFolder
            If Not Directory.Exists(sSourceBitsFoilder) Then
                ofl.WriteLine("sourceFolder Not located:" & sSourceBitsFoilder)
                Continue For
            End If
            ' The target name was built before this replacement, so it keeps the record's
            ' spelling. Only the search pattern uses "_Panoramic_".
            sImageFileName = sImageFileName.Replace("_panorama_", "_Panoramic_")
            ' The image name may appear anywhere in the file name. A copy happens only when
            ' exactly one file matches. Zero or several matches are reported with their count, and
            ' nothing is copied.
            Dim sJPs() As String = System.IO.Directory.GetFiles(sSourceBitsFoilder, "*" & sImageFileName & "*")
            If sJPs.Length = 1 Then
                Dim sSourcePic As String = sJPs(0)
                ofl.WriteLine("Found:" & sSourcePic)
                pelritoUtils.CopyFile(sSourcePic, sTargetJPGName)
            Else
                ofl.WriteLine("sourcefile Not located:" & sJPs.Length & " " & sSourceBitsFoilder & " " & sImageFileName)
            End If
        Next
        ofl.Close()
    End Sub

    ''' <summary>
    ''' Processes every direct subfolder of the target folder that holds a JFL named after the
    ''' folder itself, such as Site1\Site1.JFL. Other subfolders are skipped, and each processed
    ''' folder gets its own report.txt.
    ''' </summary>
    Private Sub FixDCILFileNameManggling(sSourceFolder As String, sTargetFolder As String, sSuffix As String)
        Dim sFolders() As String = Directory.GetDirectories(sTargetFolder)
        For Each sFolder In sFolders
            Dim sJFL As String = sFolder & "\" & System.IO.Path.GetFileName(sFolder) & ".JFL"
            If File.Exists(sJFL) Then FixDCILFileNameMangglingSingleFolder(sJFL, sSourceFolder, sSuffix)
        Next

        MessageBox.Show("Done")
    End Sub

    Private Sub LinkLabel20_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel20.LinkClicked
        Dim sSourceFolder As String = InputBox("Source JPGs root", "", "D:\my MX Exports\ValmeNiaDump")
        Dim sTargetFolder As String = InputBox("Target Folder", "", "D:\my MX Exports\ValmeNia\imagery")
        Dim sSuffix As String = InputBox("Suffix", "", "-360")
        ' Only the two folders are checked. An empty suffix is passed through, and then folder
        ' names are built without any suffix.
        If sSourceFolder = "" Or sTargetFolder = "" Then Exit Sub
        FixDCILFileNameManggling(sSourceFolder, sTargetFolder, sSuffix)

    End Sub

    ''' <summary>
    ''' Writes a CSV with the same name next to the grid file. The first line is a header: fields 1,
    ''' 2, 5 and the negated field 4 give the starting row label, the first column position, the
    ''' cell size and the step between rows. Later lines are values that build up one grid row until
    ''' a line with fewer than 8 values ends it. Each output row starts with its label formatted to
    ''' 7 decimals. An "offsets" line of column positions comes before the first row only.
    ''' </summary>
    Private Sub FormatProjectonData(sGRI As String)
        Dim sTarget As String = Path.ChangeExtension(sGRI, ".CSV")
        Dim ofl As New System.IO.StreamWriter(sTarget)
        Dim sLines() As String = File.ReadAllLines(sGRI)
        Dim iLCnt As Integer = 0
        Dim sH1 As String = ""
        Dim dNorthing As Double = 0
        Dim dEasting As Double = 0
        Dim dBREast As Double = 0
        Dim dCellSize As Double = 0
        Dim dMINEast As Double = 0
        Dim dNextEast As Double = 0
        Dim bLineDone As Boolean = False
        Dim sNewline As String = ""
        Dim iSectionCnt As Integer = 0
        Dim sOffsets As String = "offsets,"
        For Each sLine In sLines
            ' Spaces become commas, and three passes collapse runs of commas. Each pass roughly
            ' halves a run: 8 spaces give 8, 4, 2, then 1 comma. Runs longer than 8 leave empty
            ' fields.
            sLine = sLine.Trim
            sLine = sLine.Replace(" ", ",")
            sLine = sLine.Replace(",,", ",").Replace(",,", ",").Replace(",,", ",")
            If iLCnt = 0 Then
                sH1 = sLine
                dNorthing = pelritoUtils.getCSVFieldN(1, sH1, ",")
                dEasting = pelritoUtils.getCSVFieldN(2, sH1, ",")
                dBREast = -1 * pelritoUtils.getCSVFieldN(4, sH1, ",")
                dCellSize = pelritoUtils.getCSVFieldN(5, sH1, ",")
                dNextEast = dNorthing
                dMINEast = dEasting
            Else
                If sLine = "" Then Continue For
                ' The row label is written only when a new output row starts, that is, while
                ' sNewline is still empty.
                If sNewline = "" Then sNewline = dNextEast.ToString("0.0000000") & ","
                Dim iChars As Integer = pelritoUtils.getCharCount(sLine, ",")
                ' A line with iChars commas holds iChars+1 values, so c runs from 0 through
                ' iChars. Each value moves the column position on by one cell size.
                For c = 0 To iChars
                    Dim sCNum As String = pelritoUtils.getCSVField(c, sLine, ",")
                    sOffsets = sOffsets & dMINEast & ","
                    sNewline = sNewline & sCNum & ","
                    dMINEast = dMINEast + dCellSize
                Next
                ' A full input line holds 8 values (7 commas). A shorter line marks the last piece
                ' of a grid row. For example, a 20-value row arrives as 8, 8 and 4 values, and the
                ' third line ends the row.
                If iChars < 7 Then bLineDone = True
            End If
            If bLineDone Then
                If iSectionCnt = 0 Then
                    ofl.WriteLine(sOffsets)
                End If
                ofl.WriteLine(sNewline)
                sNewline = ""
                sOffsets = ""
                bLineDone = False
                ' Column positions restart at the first column, and the label moves by the negated
                ' header field 4. With field 4 equal to 2 and a start of 100, rows are labelled
                ' 100, 98, 96.
                dMINEast = dEasting
                dNextEast = dNextEast + dBREast
                iSectionCnt = iSectionCnt + 1
            End If
            iLCnt = iLCnt + 1
        Next
        ofl.Close()
    End Sub

    Private Sub LinkLabel21_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel21.LinkClicked
        Dim sGRI As String = InputBox("Source CSV", "", "C:\temp\CoordSystems\OSGM15_Malin.gri")
        If sGRI = "" Then Exit Sub
        FormatProjectonData(sGRI)
    End Sub

    ''' <summary>
    ''' Returns True when FindFirstIntersect gives a non-negative index. The intersection point it
    ''' fills in is discarded.
    ''' </summary>
    Private Function AnyIntersect(dPts1 As List(Of pelritoMaths.dPT3d), dPts2 As List(Of pelritoMaths.dPT3d)) As Boolean
        Dim dPT As New pelritoMaths.dPT3d
        Dim iInt As Integer = pelritoMaths.FindFirstIntersect(dPts1, dPts2, dPT)
        If iInt >= 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Makes two passes over the JFL. The first skips _Condition and _Defect classes and, among
    ''' LINE records the point projects onto, finds the one with the smallest absolute offset below
    ''' 100. It keeps that line's chainage and the bearing there; if no line qualifies, it returns
    ''' Nothing. The second pass has no class filter, so condition and defect records are included
    ''' too. It returns a "PERP" record for a 100-unit cross line centred on the point, every LINE
    ''' record crossing it, and every POINT record within 10 of it.
    ''' </summary>
    Private Function GenerateTablularSubset(sJFL As String, dPT As pelritoMaths.dPT3d) As List(Of String)
        Dim oRet As New List(Of String)
        Dim sLInes() As String = File.ReadAllLines(sJFL)

        ' Starting at 100 means any line whose offset from the point is 100 or more is never
        ' chosen.
        Dim dBestOffset As Double = 100
        Dim geWithin As String = ""
        Dim dBestChn As Double = -1
        Dim dBestBrg As Double = -1
        For Each sLine In sLInes
            Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            If sClass.Contains("_Condition") Or sClass.Contains("_Defect") Then
                Continue For
            ElseIf sGeom.StartsWith("LINE") Then
                Dim dPT3ds As New List(Of pelritoMaths.dPT3d)
                pelritoMaths.WKTtoPTS(sGeom, dPT3ds)
                Dim dChainage As Double
                Dim dOffset As Double
                Dim bHit As Boolean = pelritoMaths.CalcChainageDownLine(dPT3ds, dPT, dChainage, dOffset)
                If bHit Then
                    If Math.Abs(dOffset) < dBestOffset Then
                        dBestOffset = Math.Abs(dOffset)
                        dBestChn = dChainage
                        geWithin = sGeom
                        dBestBrg = pelritoMaths.CalcBearingDownLine(dPT3ds, dBestChn)
                    End If
                End If

            End If
        Next


        If geWithin = "" Then Return Nothing

        Dim dPTa As New pelritoMaths.dPT3d
        Dim dPTb As New pelritoMaths.dPT3d
        ' Bearings are in radians. Adding or subtracting π/2 turns to either side of the line's
        ' direction, and each end of the cross line lies 50 units from the point.
        pelritoMaths.BrgDistCalc2D(dPT.X, dPT.Y, dBestBrg - Math.PI / 2, 50, dPTa.X, dPTa.Y)
        pelritoMaths.BrgDistCalc2D(dPT.X, dPT.Y, dBestBrg + Math.PI / 2, 50, dPTb.X, dPTb.Y)
        Dim dPTS As New List(Of pelritoMaths.dPT3d)
        dPTS.Add(dPTa)
        dPTS.Add(dPTb)
        Dim sGeom6 As String = pelritoMaths.PolyLinetoWKT(dPTS, False)
        ' This synthetic record goes first in the result, so AllMatches.JFL shows the cross line
        ' used for selection.
        Dim sN6 As String = "{" & pelritoUtils.mkJSONpair("_FOID", "1") & "," & pelritoUtils.mkJSONpair("_CLASS", "PERP") & "," & pelritoUtils.mkJSONpair("_GEOM", sGeom6) & "},"
        oRet.Add(sN6)
        For Each sLine In sLInes
            Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            If sGeom.StartsWith("LINE") Then
                Dim dPT3ds As New List(Of pelritoMaths.dPT3d)
                pelritoMaths.WKTtoPTS(sGeom, dPT3ds)
                If AnyIntersect(dPTS, dPT3ds) Then
                    oRet.Add(sLine)
                End If
            ElseIf sGeom.StartsWith("POINT") Then
                Dim dPoint1 As New pelritoMaths.dPT3d(sGeom)
                Dim dChainage As Double
                Dim dOffset As Double
                pelritoMaths.CalcChainageBetween2points(dPoint1, dPTa, dPTb, dChainage, dOffset)
                ' The offset is measured from the line through dPTa and dPTb. A point counts as on
                ' the cross section when it lies less than 10 units either side of it.
                If Math.Abs(dOffset) < 10 Then
                    oRet.Add(sLine)
                End If
            End If
        Next

        Return oRet
    End Function

    ''' <summary>
    ''' For every subset record whose CONFIRM_ID equals the asset ID, this collects CONDITION_SCORE
    ''' from _Condition classes and DEFECT_TYPE from _Defect classes, joined with " + ". For
    ''' example, scores 3 and 4 give "3 + 4", and no match gives "NoCondition" or "NoDefect". Values
    ''' are appended to the incoming ByRef strings, so callers must pass empty strings. The function
    ''' returns True in every case.
    ''' </summary>
    Private Function BuildConditionAndDefect(sASSETID As String, sSubSets As List(Of String), ByRef sCondition As String, ByRef sDefect As String) As Boolean
        For Each sSubSet In sSubSets
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sSubSet)
            Dim sOwnerID = pelritoUtils.ExtractJSONfield("CONFIRM_ID", sSubSet)
            If sOwnerID = sASSETID Then
                If sClass.Contains("_Condition") Then
                    sCondition = sCondition & pelritoUtils.ExtractJSONfield("CONDITION_SCORE", sSubSet) & " + "
                End If
                If sClass.Contains("_Defect") Then
                    sDefect = sDefect & pelritoUtils.ExtractJSONfield("DEFECT_TYPE", sSubSet) & " + "
                End If
            End If
        Next
        If sCondition <> "" Then
            ' Removing the last three characters strips the trailing " + " left by the final
            ' append.
            sCondition = sCondition.Substring(0, sCondition.Length - 3)
        Else
            sCondition = "NoCondition"
        End If

        If sDefect <> "" Then
            sDefect = sDefect.Substring(0, sDefect.Length - 3)
        Else
            sDefect = "NoDefect"
        End If
        Return True
    End Function

    ''' <summary>
    ''' Emits one record for each subset entry that is neither a condition nor a defect and has a
    ''' Linear_Nam. Its Condition and Defects values come from matching records elsewhere in the
    ''' same subset. Each kept entry rescans the whole subset through BuildConditionAndDefect.
    ''' </summary>
    Private Function GenerateTablularDataset(sSubSets As List(Of String), dPT As pelritoMaths.dPT3d) As List(Of String)
        Dim oRet As New List(Of String)
        For Each sSubSet In sSubSets
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sSubSet)
            Dim sAssetID = pelritoUtils.ExtractJSONfield("Linear_Nam", sSubSet)
            If sClass.Contains("_Condition") Or sClass.Contains("_Defect") Then
                Continue For
            ElseIf sAssetID = "" Then
                Continue For
            End If

            Dim s1 As String = pelritoUtils.ExtractJSONfield("_FOID", sSubSet)
            Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sSubSet)
            Dim sXSP As String = pelritoUtils.ExtractJSONfield("XSP", sSubSet)
            Dim sCondition As String = ""
            Dim sDefects As String = ""
            BuildConditionAndDefect(sAssetID, sSubSets, sCondition, sDefects)
            Dim sN2 As String = "{" & pelritoUtils.mkJSONpair("_FOID", s1) & ","
            sN2 = sN2 & pelritoUtils.mkJSONpair("AssetID", sAssetID) & ","
            sN2 = sN2 & pelritoUtils.mkJSONpair("_CLASS", sClass) & ","
            sN2 = sN2 & pelritoUtils.mkJSONpair("XSP", sXSP) & ","
            sN2 = sN2 & pelritoUtils.mkJSONpair("Condition", sCondition) & ","
            sN2 = sN2 & pelritoUtils.mkJSONpair("Defects", sDefects) & ","
            sN2 = sN2 & pelritoUtils.mkJSONpair("_GEOM", sGeom) & "},"
            oRet.Add(sN2)

        Next
        Return oRet
    End Function


    Private Sub LinkLabel22_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel22.LinkClicked
        Dim sJFL As String = InputBox("Source JFL", "", "D:\rubbish\RenbeRia\sourceJFLS\FullTest1.jfl")
        If sJFL = "" Then Exit Sub
        Dim sXY As String = InputBox("Source JFL", "", "522202.2419462,209680.9563715")
        ' The point is entered as "x,y", and its Z is fixed at 0.
        Dim dPT As New pelritoMaths.dPT3d(pelritoUtils.getCSVFieldN(0, sXY, ","), pelritoUtils.getCSVFieldN(1, sXY, ","), 0)
        Dim sSubSet As List(Of String) = GenerateTablularSubset(sJFL, dPT)
        If sSubSet Is Nothing Then Exit Sub
        If sSubSet.Count = 0 Then Exit Sub
        ' The subset is written before the tabular dataset is built from it. Both files go next to
        ' the source JFL and are overwritten, and nothing is written when no nearby line was
        ' found.
        System.IO.File.WriteAllLines(Path.GetDirectoryName(sJFL) & "\AllMatches.JFL", sSubSet.ToArray)

        Dim sTDS As List(Of String) = GenerateTablularDataset(sSubSet, dPT)
        If sTDS Is Nothing Then Exit Sub
        If sTDS.Count = 0 Then Exit Sub
        System.IO.File.WriteAllLines(Path.GetDirectoryName(sJFL) & "\TabularData.JFL", sTDS.ToArray)

    End Sub

    ''' <summary>
    ''' Copies each file in the folder that matches the wildcard and whose full text contains the
    ''' criteria, using String.Contains, which is case-sensitive. The target folder is created if
    ''' needed. A missing source folder makes the call do nothing. Directory.GetFiles searches only
    ''' the top folder here, so copies placed in a subfolder are not scanned again.
    ''' </summary>
    Private Sub CopyMatches(sFOLDER As String, sWild As String, sTarget As String, sCriteria As String)
        If Not Directory.Exists(sFOLDER) Then Exit Sub
        Directory.CreateDirectory(sTarget)
        Dim sFiles() As String = Directory.GetFiles(sFOLDER, sWild)
        For Each sFile In sFiles
            Dim sText As String = System.IO.File.ReadAllText(sFile)
            If sText.Contains(sCriteria) Then
                pelritoUtils.CopyFile(sFile, sTarget & "\" & Path.GetFileName(sFile))
            End If
        Next
    End Sub

    Private Sub LinkLabel23_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel23.LinkClicked
        Dim sFOLDER As String = InputBox("DAC Folder", "", "D:\rubbish\priberen\rescue\PriberenNI")
        Dim sWild As String = InputBox("Wildcard", "", "*.dac")
        Dim sCriteria As String = InputBox("Criteria", "", "NI-GY-05b-18")
        ' The prompts are not checked. An empty criteria matches every file, because
        ' String.Contains("") is True. An empty folder path fails the Directory.Exists test, so
        ' nothing is copied.
        CopyMatches(sFOLDER, sWild, sFOLDER & "\Match", sCriteria)
        MessageBox.Show("done")
    End Sub

    Private Sub LinkLabel24_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel24.LinkClicked
        Dim sSource As String = InputBox("Source JFL", "", "D:\rubbish\TrimToBoundTests\Roads.JFL")
        Dim sBount As String = InputBox("Bounday JFL", "", "D:\rubbish\TrimToBoundTests\Bound.JFL")
        If sSource = "" Or sBount = "" Then Exit Sub
        Dim sTG As String = System.IO.Path.GetDirectoryName(sBount) & "\" & "TrimResults.JFL"
        Dim sJFLs As List(Of String) = pelritoUtils.ReadAllLines(sSource)
        ' The whole boundary file is read as one text, and its _GEOM value is the boundary passed
        ' to TrimToBoundary. The results go to TrimResults.JFL beside the boundary file.
        Dim sBoundText As String = pelritoUtils.ReadCompleteFile(sBount)
        Dim sBndGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sBoundText)
        Dim sResults As List(Of String) = pelritoMaths.TrimToBoundary(sJFLs, sBndGeom)
        System.IO.File.WriteAllLines(sTG, sResults.ToArray)

    End Sub


    Private Sub LinkLabel25_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel25.LinkClicked
        Dim sSource As String = InputBox("Raw JFL", "", "C:\rubbish\FNS\SampleProject\YorkSample.jfl")
        If sSource = "" Then Exit Sub
        Dim oCustomisations As New clsCustomisations
        ' The output is "<name>-Mod.JFL" in the source file's folder.
        oCustomisations.ProcessFNSJob(sSource, System.IO.Path.GetDirectoryName(sSource) & "\" & System.IO.Path.GetFileNameWithoutExtension(sSource) & "-Mod.JFL", "FNS")

    End Sub


    ''' <summary>
    ''' Does not remove the record. It replaces the line in place with a copy whose _STYLE is
    ''' "Red,3", so list positions stay stable for callers iterating by index. IndexOf finds the
    ''' first equal line, so among identical lines the first is restyled. A line not in the list
    ''' gives -1, and RemoveAt then throws.
    ''' </summary>
    Private Function MarkAsDelete(sLine As String, sLines As List(Of String)) As Boolean
        Dim iIndex As Integer = sLines.IndexOf(sLine)
        sLines.RemoveAt(iIndex)
        sLine = pelritoUtils.ReplaceJSONfield("_STYLE", "Red,3", sLine)
        sLines.Insert(iIndex, sLine)
    End Function

    ''' <summary>
    ''' Skips records without geometry or already styled red. For the rest, it looks for the nearest
    ''' other record with a different _FOID, a geometry, and a style containing "Blue", closer than
    ''' 6 units. Finding none returns False. Otherwise the two capture dates are compared, and the
    ''' list may be updated through MarkAsDelete.
    ''' </summary>
    Private Function RemoveSingleDuplicates(sLine As String, sLines As List(Of String)) As Boolean

        Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
        If sGeom = "" Then Return False
        Dim sFOID As String = pelritoUtils.ExtractJSONfield("_FOID", sLine)
        Dim sCaptureDate = pelritoUtils.ExtractJSONfield("CaptureDate", sLine)
        Dim sStyle As String = pelritoUtils.ExtractJSONfield("_STYLE", sLine)
        If sStyle.Contains("Red") Then Return False
        Dim dtCapture As Date = pelritoUtils.ToDate(sCaptureDate)
        Dim dPt1 As New pelritoMaths.dPT3d(sGeom)
        Dim dClosestD As Double = 6
        Dim sClosestLine As String = ""
        For Each sLine2 In sLines
            Dim sGeom2 As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine2)
            Dim sFoid2 As String = pelritoUtils.ExtractJSONfield("_FOID", sLine2)
            Dim sStyle2 = pelritoUtils.ExtractJSONfield("_STYLE", sLine2)
            If sFoid2 <> sFOID And sGeom2 <> "" And sStyle2.Contains("Blue") Then
                Dim dPt2 As New pelritoMaths.dPT3d(sGeom2)
                Dim dSep As Double = pelritoMaths.GetDist(dPt1.X, dPt1.Y, dPt2.X, dPt2.Y)
                If dSep < dClosestD Then
                    dClosestD = dSep
                    sClosestLine = sLine2
                End If
            End If
        Next
        If sClosestLine = "" Then Return False
        Dim sCapture2 = pelritoUtils.ExtractJSONfield("CaptureDate", sClosestLine)
        Dim dtCapture2 As Date = pelritoUtils.ToDate(sCapture2)
        ' Positive when this record was captured later than its neighbour. A record captured 9
        ' days after the neighbour gives 9, which is over the 7-day limit. A gap of 7 days or
        ' less, or an earlier capture, leaves both records unchanged.
        Dim dDayDiff As Double = dtCapture.Subtract(dtCapture2).TotalDays
        If dDayDiff > 7 Then
            If DateTime.Compare(dtCapture2, dtCapture) > 0 Then
                MarkAsDelete(sClosestLine, sLines)
                Return True
            Else
                MarkAsDelete(sLine, sLines)
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Each index re-reads the current list entry, so a record restyled red during an earlier check
    ''' is skipped when its turn comes. Red records are never picked as neighbours either, because
    ''' neighbours must be styled Blue. The While loop repeats the check for the same record until
    ''' it returns False.
    ''' </summary>
    Private Sub DeDuplicateGullies(sSource As String, sTarget As String)
        Dim oLList As List(Of String) = File.ReadAllLines(sSource).ToList
        For i = 0 To oLList.Count - 1
            Dim sLine As String = oLList(i)
            While RemoveSingleDuplicates(sLine, oLList)

            End While
        Next
        File.WriteAllLines(sTarget, oLList.ToArray)
    End Sub


    ''' <summary>
    ''' True when any of the first iCnt lines has the same _FOID and the same _GEOM text. Other
    ''' fields are ignored. The scan is linear, so the whole pass is quadratic in the line count.
    ''' </summary>
    Private Function AlreadyExported(sLine As String, sLines As List(Of String), iCnt As Integer) As Boolean
        Dim sFOID1 As String = pelritoUtils.ExtractJSONfield("_FOID", sLine)
        Dim sGeom1 As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
        For i = 0 To iCnt - 1
            Dim sLine2 As String = sLines(i)
            Dim sFOID2 As String = pelritoUtils.ExtractJSONfield("_FOID", sLine2)
            Dim sGeom2 As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine2)
            If sFOID1 = sFOID2 And sGeom1 = sGeom2 Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Keeps the first occurrence of each _FOID and _GEOM pair and drops later repeats. For
    ''' example, FOID 7 with the same geometry at positions 0 and 5 drops position 5 and counts 1
    ''' skipped. The progress count goes to the console for every line.
    ''' </summary>
    Private Sub RemoveSimpleRepeats(sSource As String, sTarget As String)
        Dim oLList As List(Of String) = File.ReadAllLines(sSource).ToList
        Dim iCNt As Integer = 0
        Dim iRep As Integer
        Dim ofL As New System.IO.StreamWriter(sTarget)
        While iCNt < oLList.Count
            Dim bNOWrite As Boolean = False
            Dim sLine As String = oLList(iCNt)
            If AlreadyExported(sLine, oLList, iCNt) Then
                bNOWrite = True
                iRep = iRep + 1
            End If
            If Not bNOWrite Then
                ofL.WriteLine(sLine)
            End If
            iCNt = iCNt + 1
            Console.WriteLine(iCNt)
        End While
        ofL.Close()
        MessageBox.Show(iRep & "skipped")
    End Sub

    Private Sub RemoveTwoSyles(sSource As String, sTarget As String)
        Dim oLList As List(Of String) = File.ReadAllLines(sSource).ToList
        Dim iCNt As Integer = 0
        Dim ofL As New System.IO.StreamWriter(sTarget)
        While iCNt < oLList.Count
            Dim bNOWrite As Boolean = False
            Dim sLine As String = oLList(iCNt)
            ' An occurrence of "_STYLE" at index 0 is treated as absent.
            Dim iHasStyle As Integer = sLine.IndexOf("_STYLE")
            If iHasStyle > 0 Then
                Dim iHasStyle1 As Integer = sLine.IndexOf("_STYLE", iHasStyle + 1)
                If iHasStyle1 > 0 Then
                    ' The second "_STYLE" loses its underscore and gains "sec", becoming
                    ' "secSTYLE", so the line keeps one _STYLE key. Any third occurrence is left
                    ' as is.
                    sLine = sLine.Substring(0, iHasStyle1) & "sec" & sLine.Substring(iHasStyle1 + 1)
                End If
            End If

            ofL.WriteLine(sLine)
            iCNt = iCNt + 1
            Console.WriteLine(iCNt)
        End While
        ofL.Close()
    End Sub

    Private Sub EnsureAllUniqueFOIDs(sSource As String, sTarget As String)
        Dim oLList As List(Of String) = File.ReadAllLines(sSource).ToList
        Dim oFOIDS As New List(Of String)
        Dim iRenamed As Integer = 0
        Dim iCNt As Integer = 0
        Dim ofL As New System.IO.StreamWriter(sTarget)
        While iCNt < oLList.Count
            Dim sLine As String = oLList(iCNt)
            Dim sFOID As String = pelritoUtils.ExtractJSONfield("_FOID", sLine)
            If sFOID <> "" Then
                If oFOIDS.Contains(sFOID) Then
                    sFOID = sFOID & "-" & iCNt
                    sLine = pelritoUtils.ReplaceJSONfield("_FOID", sFOID, sLine)
                    iRenamed = iRenamed + 1
                    oFOIDS.Add(sFOID)
                Else
                    oFOIDS.Add(sFOID)
                End If
            End If
            ofL.WriteLine(sLine)
            iCNt = iCNt + 1
        End While
        ofL.Close()
    End Sub

    Private Sub LinkLabel26_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel26.LinkClicked
        Dim sSource As String = InputBox("Raw JFL", "", "C:\rubbish\Ralvozo\FullRaw\All\GullyPts1 2 3.JFL")
        If sSource = "" Then Exit Sub
        Dim sInter As String = System.IO.Path.GetDirectoryName(sSource) & "\" & System.IO.Path.GetFileNameWithoutExtension(sSource) & "-Inter.JFL"
        Dim sTg1 As String = System.IO.Path.GetDirectoryName(sSource) & "\" & System.IO.Path.GetFileNameWithoutExtension(sSource) & "-Mod.JFL"
        Dim sTg2 As String = System.IO.Path.GetDirectoryName(sSource) & "\" & System.IO.Path.GetFileNameWithoutExtension(sSource) & "-Mod2.JFL"
        Dim sTg3 As String = System.IO.Path.GetDirectoryName(sSource) & "\" & System.IO.Path.GetFileNameWithoutExtension(sSource) & "-Mod3.JFL"
        Dim sTg4 As String = System.IO.Path.GetDirectoryName(sSource) & "\" & System.IO.Path.GetFileNameWithoutExtension(sSource) & "-NonDups.JFL"
        Dim sTg5 As String = System.IO.Path.GetDirectoryName(sSource) & "\" & System.IO.Path.GetFileNameWithoutExtension(sSource) & "-AllUnique.JFL"
        ' The input is "<name>-NonDups.JFL" next to the chosen file, which must already exist. The
        ' chosen file itself is not read.
        EnsureAllUniqueFOIDs(sTg4, sTg5)
        MessageBox.Show("Done")
    End Sub

    ''' <summary>
    ''' Looks for a .JSN with the same base name in a "Current" subfolder next to the TXT. If it is
    ''' missing, a default Point feature header record is returned. Otherwise the text before the
    ''' first "[" is returned, and an empty string comes back when "[" is absent or is the first
    ''' character.
    ''' </summary>
    Private Function GenerateNewHFormHeader(sTXT As String) As String
        Dim sJSN As String = System.IO.Path.GetDirectoryName(sTXT) & "\Current\" & System.IO.Path.GetFileNameWithoutExtension(sTXT) & ".JSN"
        If Not File.Exists(sJSN) Then Return "{""FeatureShortName"":"""",""FeatureType"":""Point"",""FeatureStyling"":""Red,8"",""Preview"":"""",""MapAnno"":""0"",""ChildFeatures"":""""},"
        Dim sJson As String = File.ReadAllText(sJSN)
        Dim incIND As Integer = sJson.IndexOf("[")
        If incIND > 0 Then
            Return sJson.Substring(0, incIND)
        End If
        Return ""
    End Function

End Class
