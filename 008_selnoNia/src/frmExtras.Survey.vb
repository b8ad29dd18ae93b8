' A set of one-off data conversion tools on the form, each started from a link label. Every
' handler asks for paths with InputBox, calls a worker that reads the whole input with
' File.ReadAllLines, rewrites lines through a StreamWriter or WriteAllLines, and then shows a
' message. The survey tools first add missing face-2 readings to total station .gka files and then
' average each unit's face-1 shots into coordinates. The other workers act on JFL lines of
' JSON-style fields such as _CLASS, _FOID and _GEOM, using pelritoUtils and pelritoMaths helpers.
' The workers share no state, and only LinkLabel31 depends on call order, since its averaging step
' reads the folder that the fixing step writes.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports pelritoJFLtoIceDOCX
Imports pelritoPostGIS
Imports Rebex.Security.Certificates
Imports System.Dynamic
Imports System.Data.Odbc
Imports Newtonsoft.Json
Imports selnoNia.pelritoUtils
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Runtime.InteropServices

Partial Public Class frmExtras
    Inherits System.Windows.Forms.Form

#Region "GCP Survey"


    ''' <summary>
    ''' Copies every source line to the target. When a face-1 line with a positive observation ID is
    ''' not followed by a face-2 line, it writes a made-up face-2 line after it and logs the gap.
    ''' The log sits beside the target with a .TXT extension and is deleted first, so AppendAllText
    ''' starts each run with an empty log.
    ''' </summary>
    Private Sub FixSingleGKA(ByVal sSourceGKA As String, ByVal sTargetGKA As String)
        Dim s() As String = File.ReadAllLines(sSourceGKA)
        Dim w As New StreamWriter(sTargetGKA)
        Dim LogFile As String = Path.ChangeExtension(sTargetGKA, ".TXT")
        pelritoUtils.DeleteFile(LogFile)

        Dim iCount As Integer = 0
        For ll As Integer = 0 To s.Count - 1
            Dim sThisLine As String = s(ll)
            w.WriteLine(sThisLine)
            Dim ObsID As String = pelritoUtils.getCSVField(2, sThisLine, ",")
            Dim sFace As String = pelritoUtils.getCSVField(6, sThisLine, ",")


            ' Field 2 holds the observation ID and field 6 the face. The last line has no
            ' following line to check, but it has already been written above, so nothing is lost.
            If sFace = "1" And pelritoUtils.ToInt(ObsID) > 0 Then
                If ll = s.Count - 1 Then
                    Continue For
                End If

                Dim sNextLine As String = s(ll + 1)
                Dim sNextFace As String = pelritoUtils.getCSVField(6, sNextLine, ",")
                ' If the next line is face 2, the pair is complete and nothing is inserted.
                If sNextFace <> "2" Then
                    ' insert a line of data
                    Dim MyObs As New TotalStnObs
                    MyObs.UnPackLine(sThisLine)
                    Dim sLogEntry As String = "Obs Missing For" & _
                        MyObs.sObsID & " " & _
                        MyObs.sName & " at " & _
                        pelritoUtils.StandardDate(MyObs.dtObsTime, True)

                    ' Turns the face-1 horizontal angle from degrees into gons (400 per circle)
                    ' and adds 200 gons to get the reversed reading. For example, 90° becomes 100
                    ' + 200 = 300 gon, and 270° becomes 500, which wraps to 100.
                    Dim dRevHA As Double = MyObs.dHA / 360 * 400 + 200
                    If dRevHA > 400 Then dRevHA -= 400
                    ' The face-2 vertical reading is 400 gons minus the face-1 reading in gons.
                    ' For example, 90° gives 400 − 100 = 300 gon.
                    Dim dRevVA As Double = 400 - MyObs.dVA / 360 * 400
                    If dRevHA > 400 Then dRevHA -= 400
                    Dim sRevHA As String = dRevHA.ToString("0.0000")
                    Dim sRevVA As String = dRevVA.ToString("0.0000")
                    ' Starts from a copy of the face-1 line and replaces only field 10
                    ' (horizontal), field 12 (vertical) and field 6 (face), so the ID, name, time
                    ' and distance carry over unchanged.
                    Dim sNewLine As String = sThisLine
                    sNewLine = ReplaceCSVField(10, sRevHA, sNewLine)
                    sNewLine = ReplaceCSVField(12, sRevVA, sNewLine)
                    sNewLine = ReplaceCSVField(6, "2", sNewLine)
                    ' The new line is written right after its face-1 partner, so the output keeps
                    ' the face-1/face-2 pairing that the check above looks for.
                    w.WriteLine(sNewLine)
                    File.AppendAllText(LogFile, sLogEntry & Environment.NewLine)
                End If
            End If

        Next
        w.Close()
    End Sub

    ''' <summary>
    ''' Handles only the .gka files directly in the source folder. Each output keeps its base name
    ''' in the target folder, which is created first; CreateDirectory does nothing if the folder
    ''' already exists.
    ''' </summary>
    Private Sub FixGKAs(ByVal sSourceFolder As String, ByVal sTargetFolder As String)
        Dim sGKAs() As String = Directory.GetFiles(sSourceFolder, "*.gka")
        Directory.CreateDirectory(sTargetFolder)
        For Each sGKA As String In sGKAs
            Dim sTargetGKA As String = sTargetFolder & "\" & Path.GetFileNameWithoutExtension(sGKA) & ".gka"
            FixSingleGKA(sGKA, sTargetGKA)
        Next
    End Sub

    ''' <summary>
    ''' Works in two passes over the lines. The first pass collects the distinct unit names. The
    ''' second pass, run once per name, turns that name's face-1 shots into coordinates from the
    ''' station origin and writes their mean as one tab-separated line.
    ''' </summary>
    Private Sub AverageSingleGKA(ByVal sSourceGKA As String, ByVal sTargetJFL As String)
        Dim s() As String = File.ReadAllLines(sSourceGKA)
        Dim w As New StreamWriter(sTargetJFL)
        Dim iCount As Integer = 0
        Dim sLastUnitID As String = ""
        Dim FirstStnOrientation As New pelritoMaths.dPT3d
        Dim Lst_AllUnitIDs As New List(Of String)
        For Each sThisLine As String In s
            Dim FirstObs As New TotalStnObs
            FirstObs.UnPackLine(sThisLine)
            ' Only observations dated after 2018 give unit names. Contains drops repeated names,
            ' so the names stay in the order they first appear.
            If FirstObs.dtObsTime.Year > 2018 Then
                If Lst_AllUnitIDs.Contains(FirstObs.sName) = False Then Lst_AllUnitIDs.Add(FirstObs.sName)
            End If
        Next

        For Each sUnitID As String In Lst_AllUnitIDs
            Dim sumE As Double = 0
            Dim sumN As Double = 0
            Dim sumZ As Double = 0
            Dim iUnitIDCount As Integer = 0
            For Each sThisLine As String In s

                If sThisLine.Contains(",") = False Then Continue For
                ' sLastUnitID is set only once, so the first comma-containing line in the file is
                ' taken as the station record, and its fields 7, 8 and 9 become the X, Y, Z origin
                ' for every computed shot.
                If sLastUnitID = "" Then
                    sLastUnitID = sThisLine
                    FirstStnOrientation = New pelritoMaths.dPT3d(pelritoUtils.getCSVFieldN(7, sThisLine, ","), pelritoUtils.getCSVFieldN(8, sThisLine, ","), pelritoUtils.getCSVFieldN(9, sThisLine, ","))
                    Continue For
                End If
                Dim OBS As New TotalStnObs
                OBS.UnPackLine(sThisLine)
                ' Uses face-1 shots only, so the face-2 partners, including the lines made up by
                ' FixSingleGKA, are not counted twice. Shots with zero slope distance have no
                ' position and are also skipped.
                If OBS.sName = sUnitID And OBS.sFace = "1" And pelritoUtils.ToDouble(OBS.dSD) > 0 Then
                    Dim dRadHA As Double = pelritoMaths.asRads(OBS.dHA)
                    Dim dRadVA As Double = pelritoMaths.asRads(OBS.dVA)
                    ' The angles are turned into radians, and BrgDistCalc3D projects the slope
                    ' distance from the station origin. The coordinates it gives are then read
                    ' back from OBS.dE, dN and dZ for summing.
                    pelritoMaths.BrgDistCalc3D(FirstStnOrientation.X, FirstStnOrientation.Y, FirstStnOrientation.Z, dRadHA, dRadVA, OBS.dSD, OBS.dE, OBS.dN, OBS.dZ)
                    sumE += OBS.dE
                    sumN += OBS.dN
                    sumZ += OBS.dZ
                    iUnitIDCount += 1
                End If

            Next
            ' A unit needs at least two shots to be written. For example, eastings of 100.002,
            ' 100.004 and 100.006 average to 100.0040.
            If iUnitIDCount > 1 Then
                Dim NewPTS As New pelritoMaths.dPT3d(sumE / iUnitIDCount, sumN / iUnitIDCount, sumZ / iUnitIDCount)
                ' The unit ID goes in columns 1 and 4, and E, N, Z go in columns 8 to 10 with four
                ' decimals. The commas are then changed to tabs, so the file is tab-delimited even
                ' though its name ends in .CSV.
                Dim sTextLine As String = sUnitID & ",,," & sUnitID & ",,,," & NewPTS.X.ToString("0.0000") & "," & NewPTS.Y.ToString("0.0000") & "," & NewPTS.Z.ToString("0.0000")
                sTextLine = sTextLine.Replace(",", vbTab)
                w.WriteLine(sTextLine)
            End If

        Next


        w.Close()
    End Sub

    ''' <summary>
    ''' Builds a left-side line, then a right-side line, from named datum points, in the order the
    ''' datums are defined. It then walks the chainage from dStart to dEnd inclusive in steps of
    ''' dSpace, writing the interpolated point at each step. dSpace must be positive, or the loop
    ''' never ends.
    ''' </summary>
    Private Sub OutputAlignmentData(ByVal sAvFile As String, ByVal sAlignDef As String, ByVal sTarget As String, ByVal dSpace As Double, ByVal dStart As Double, ByVal dEnd As Double)
        Dim sDatums() As String = sAlignDef.Split(",")
        Dim sAvs() As String = File.ReadAllLines(sAvFile)
        Dim w As New StreamWriter(sTarget)

        For LeftRightSide As Integer = 1 To 2

            Dim Lst_Datums As New List(Of pelritoMaths.dPT3d)
            ' The prefix is the first two characters of the first datum, for example "AL" from
            ' "AL-3". On the second pass every L becomes R, so the right side reads "AR" and its
            ' datums read "AR-3" and so on.
            Dim sPrefix As String = sDatums.First.Substring(0, 2)
            If LeftRightSide = 2 Then sPrefix = sPrefix.Replace("L", "R")
            For Each sDatum As String In sDatums
                If LeftRightSide = 2 Then sDatum = sDatum.Replace("L", "R")
                For Each sAv As String In sAvs
                    Dim svals() As String = sAv.Split(",")
                    ' A datum that is missing from the file is simply left out of the line. A name
                    ' that matches several rows adds each of them.
                    If svals(0) = sDatum Then
                        Dim NewPTS As New pelritoMaths.dPT3d(svals(1), svals(2), svals(3))
                        Lst_Datums.Add(NewPTS)
                    End If
                Next
            Next
            Dim dChain As Double = dStart
            Do While dChain <= dEnd
                Dim NewPTS As pelritoMaths.dPT3d = pelritoMaths.CalcXYDownLine(Lst_Datums, dChain, 0)
                ' The label is the prefix plus the whole-number chainage, for example "AL-150" at
                ' chainage 150.
                Dim sTextLine As String = sPrefix & "-" & dChain.ToString("0")

                ' Uses the same column layout as the averaged points: the label in columns 1 and 4
                ' and the coordinates in columns 8 to 10.
                sTextLine &= "," & "," & "," & sTextLine & "," & "," & "," & "," & NewPTS.X.ToString("0.0000") & "," & NewPTS.Y.ToString("0.0000") & "," & NewPTS.Z.ToString("0.0000")
                sTextLine = sTextLine.Replace(",", vbTab)
                w.WriteLine(sTextLine)
                dChain += dSpace
            Loop

        Next
        w.Close()

    End Sub

    ''' <summary>
    ''' Writes one averages file per .gka, named .CSV, into the target folder. It also creates a
    ''' sibling folder whose path has "\Averages" replaced by "\Align".
    ''' </summary>
    Private Sub AverageGKAs(ByVal sSourceFolder As String, ByVal sTargetFolder As String)
        Dim sGKAs() As String = Directory.GetFiles(sSourceFolder, "*.gka")
        Directory.CreateDirectory(sTargetFolder)
        Directory.CreateDirectory(sTargetFolder.Replace("\Averages", "\Align"))
        For Each sGKA As String In sGKAs
            Dim sTargetJFL As String = sTargetFolder & "\" & Path.GetFileNameWithoutExtension(sGKA) & ".CSV"


            AverageSingleGKA(sGKA, sTargetJFL)

            Dim sTargetAlign As String = sTargetJFL.Replace("\Averages", "\Align")
            Dim sAlignDef As String = "AL-3,AL-6,AL-9,AL-12,AL-15,AL-18,AL-21,AL-24,AL-27,AL-30,AL-33,AL-36,AL-39,AL-42,AL-45,AL-48,AL-51,AL-54,AL-57,AL-60,AL-63,AL-66,AL-69"


        Next


    End Sub


    ''' <summary>
    ''' Fixing must run before averaging, because AverageGKAs reads the "\fixed" folder that FixGKAs
    ''' fills.
    ''' </summary>
    Private Sub LinkLabel31_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel31.LinkClicked
        Dim sBaseFolder As String = InputBox("Enter Folder to data to fix", , "C:\rubbish\LORVETIX\tofix")
        FixGKAs(sBaseFolder, sBaseFolder & "\fixed")
        AverageGKAs(sBaseFolder & "\fixed", sBaseFolder & "\Averages")
        MessageBox.Show("Done")

    End Sub
    ''' <summary>
    ''' An empty answer cancels. Input that contains a dot is treated as a single file; any other
    ''' input is treated as a folder, and every .jsn file in it is passed to JSNToTXT.
    ''' </summary>
    Private Sub LinkLabel32_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel32.LinkClicked
        Dim sSource As String = InputBox("Enter TXT Definition", , "C:\rubbish\FNS\FormDesign\WelfareVanChecks.JSN")
        If sSource = "" Then Exit Sub
        If sSource.Contains(".") Then
            JSNToTXT(sSource)
        Else
            Dim sJSNs() As String = Directory.GetFiles(sSource, "*.jsn")
            For Each sJSN As String In sJSNs
                JSNToTXT(sJSN)
            Next
        End If
        MessageBox.Show("done")
    End Sub

#End Region

#Region "PriberenNI"
    ''' <summary>
    ''' Rewrites one CSV into the fix folder under the same file name. The first line is treated as
    ''' the header: it is tidied and five key columns are added in front of it. Each data line gets
    ''' the same five values: an asset ID used for both _FOID and AssetID, the class twice, and the
    ''' file's base name as the area name.
    ''' </summary>
    Private Sub FixPriberenCSV(ByVal sCSV As String, ByVal sFixFolder As String, ByVal sClass As String)
        Dim sSource() As String = File.ReadAllLines(sCSV)
        Dim w As New StreamWriter(sFixFolder & "\" & Path.GetFileName(sCSV))
        Dim iCount As Integer = 0
        Dim sAreaName As String = Path.GetFileNameWithoutExtension(sCSV)
        ' The ID seed comes from the clock once per file and goes up by one for every line,
        ' including the header and skipped lines. IDs are therefore unique within a file but can
        ' have gaps.
        Dim ObjID As Long = Date.Now.Ticks
        For Each sLine As String In sSource
            Dim sAssetID As String = "NI-" & sClass & "-" & ObjID
            Dim bSkip As Boolean = False
            ' A line that is empty apart from commas and spaces, or a totals row, is dropped. The
            ' counter and the ID still move on past it.
            If sLine.Replace(",", "").Trim() = "" Or sLine.Contains(",Total number") Then
                bSkip = True
            End If
            ' Header clean-up: dots are removed, spaces next to commas are trimmed, the remaining
            ' spaces become underscores, and the coordinate headings are shortened to X and Y.
            If iCount = 0 Then
                sLine = sLine.Replace(".", "")
                sLine = sLine.Replace(", ", ",")
                sLine = sLine.Replace(" ,", ",")
                sLine = sLine.Replace(" ", "_")
                sLine = sLine.Replace("X_Co-Ordinate", "X")
                sLine = sLine.Replace("Y_Co-Ordinate", "Y")
                sLine = "_FOID,_CLASS,AreaName,AssetID,AssetType," & sLine
            Else
                sLine = sAssetID & "," & sClass & "," & sAreaName & "," & sAssetID & "," & sClass & "," & sLine
            End If
            If bSkip = False Then w.WriteLine(sLine)
            iCount += 1
            ObjID += 1
        Next
        w.Close()
    End Sub

    ''' <summary>
    ''' The class passed to each file is the folder's own name. For example, a folder ending in
    ''' \Pipes gives IDs such as NI-Pipes-&lt;ticks&gt;.
    ''' </summary>
    Private Sub FixPriberenCSVFolder(ByVal sFolder As String, ByVal sFixFolder As String, ByVal sClass As String)
        Dim sCSVs() As String = Directory.GetFiles(sFolder, "*.CSV")
        Directory.CreateDirectory(sFixFolder)
        For Each sCSV As String In sCSVs
            FixPriberenCSV(sCSV, sFolder & "\fixed", IO.Path.GetFileName(sFolder))
        Next
    End Sub


    ''' <summary>
    ''' The class is the last part of the chosen folder path, and the output goes to its "\fixed"
    ''' subfolder.
    ''' </summary>
    Private Sub LinkLabel33_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel33.LinkClicked
        Dim sBaseFolder As String = InputBox("Enter Folder to data to fix", , "C:\rubbish\PriberenNI\Source\Drainage\Culverts")
        FixPriberenCSVFolder(sBaseFolder, sBaseFolder & "\fixed", IO.Path.GetFileName(sBaseFolder))
        MessageBox.Show("Done")

    End Sub
#End Region

    ''' <summary>
    ''' Passes each .JSN form in the source folder to CreateCSSEntry, using one clsCustomisations
    ''' instance for all of them.
    ''' </summary>
    Private Sub GenFormsCartoCSS(ByVal sSourceFolder As String, ByVal sTargetFolder As String)
        Dim sJSNs() As String = Directory.GetFiles(sSourceFolder, "*.JSN")
        Dim myCC As New clsCustomisations
        For Each sJSN As String In sJSNs
            myCC.CreateCSSEntry(sJSN, sTargetFolder, False)
        Next

    End Sub

    Private Sub LinkLabel34_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel34.LinkClicked
        Dim sForms As String = InputBox("Enter Forms Folder", , "C:\DaldaRix\masterconsoledata\TorveNo Daldarix\Forms")
        Dim sOutfolder As String = InputBox("Enter WebData Folder", , "C:\DaldaRix\Docs\Webdata\TorveNo")
        GenFormsCartoCSS(sForms, sOutfolder)
        MessageBox.Show("Done")

    End Sub

    ''' <summary>
    ''' Scans every line for POINT geometry and keeps the Z of the point nearest in plan (X, Y only)
    ''' that has a Z above zero. Only points closer than 999 count. Because the test is a strict
    ''' less-than, the first of two equally near points wins. It returns -1 when nothing qualifies.
    ''' </summary>
    Private Function FindCloestedZ(ByVal dptFind As pelritoMaths.dPT3d, ByVal slines() As String) As Double
        Dim dClosest As Double = 999
        Dim GroundLevel As Double = -1
        For Each sThisLine As String In slines
            Dim sgeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sThisLine)
            If sgeom.StartsWith("POINT") Then
                Dim PTS As New pelritoMaths.dPT3d(sgeom)
                Dim dHDist As Double = pelritoMaths.GetDist(dptFind.X, dptFind.Y, PTS.X, PTS.Y)
                If dHDist < dClosest And PTS.Z > 0 Then
                    dClosest = dHDist
                    GroundLevel = PTS.Z
                End If

            End If
        Next
        Return GroundLevel
    End Function

#Region "Privitor"
    ''' <summary>
    ''' Fills in missing heights from the nearest point in the same file. LINESTRING vertices with a
    ''' Z of exactly 0, and POINTs with a Z of 0 or less, take the Z that FindCloestedZ returns.
    ''' Lines with any other geometry are copied unchanged.
    ''' </summary>
    Private Sub Mk3dJFL(ByVal sSourceFile As String, ByVal sTargetFile As String)
        Dim slines() As String = File.ReadAllLines(sSourceFile)
        Dim w As New StreamWriter(sTargetFile)
        For Each sThisLine As String In slines
            Dim geom As String = pelritoUtils.ExtractJSONfield("_GEOM", sThisLine)
            Dim FOID As String = pelritoUtils.ExtractJSONfield("_FOID", sThisLine)
            If geom.StartsWith("LINESTRING") Then
                Dim Lst_Points As New List(Of pelritoMaths.dPT3d)
                Dim Lst_NewPoints As New List(Of pelritoMaths.dPT3d)
                pelritoMaths.WKTtoPTS(geom, Lst_Points)
                For Each dpt As pelritoMaths.dPT3d In Lst_Points
                    If dpt.Z = 0 Then
                        ' The lookup searches the original slines, so heights filled in earlier in
                        ' this run are not used as sources.
                        dpt.Z = FindCloestedZ(dpt, slines)
                        If dpt.Z <= 0 Then
                            ' When no height is found, a blocking message box appears for each
                            ' such vertex, and the vertex keeps the returned value.
                            MessageBox.Show("Nothing for " & FOID)
                        End If
                    End If
                    Lst_NewPoints.Add(dpt)
                Next
                ' The rebuilt WKT replaces _GEOM, so the later POINT check fails for this line and
                ' the line is written once.
                geom = pelritoMaths.PolyLinetoWKT(Lst_NewPoints, False)
                sThisLine = pelritoUtils.UpdateJSONField("_GEOM", geom, sThisLine)
            End If
            If geom.StartsWith("POINT") Then
                Dim dpt As New pelritoMaths.dPT3d(geom)
                If dpt.Z <= 0 Then
                    dpt.Z = FindCloestedZ(dpt, slines)
                    geom = dpt.asWKT()
                    sThisLine = pelritoUtils.UpdateJSONField("_GEOM", geom, sThisLine)
                    If dpt.Z <= 0 Then
                        MessageBox.Show("Nothing for " & FOID)
                    End If
                End If

            End If
            w.WriteLine(sThisLine)
        Next
        w.Close()
    End Sub
#End Region

    Private Sub LinkLabel35_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel35.LinkClicked
        Dim sSource As String = InputBox("Enter Source File", , "C:\Temp\mx\Privitor\Alban Rt Park.JFL")
        Dim sTarget As String = InputBox("Enter Target File", , "C:\Temp\mx\Privitor\Alban Rt Park2.JFL")
        Mk3dJFL(sSource, sTarget)
        MessageBox.Show("Done")

    End Sub

    ''' <summary>
    ''' For each line that has a _CLASS value, every field name containing spaces gets underscores
    ''' in place of the spaces. Only text of the form ",name:" is matched, so a field that follows
    ''' "{" directly is left as it is. All output is held in memory and written once at the end.
    ''' </summary>
    Private Sub RemoveJFLFieldNameSpaces(ByVal sSourceFile As String, ByVal sTargetFile As String)
        Dim slines() As String = File.ReadAllLines(sSourceFile)
        Dim sOutLines As New List(Of String)
        For Each sThisLine As String In slines
            Dim FClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sThisLine)
            If FClass <> "" Then
                Dim FieldNames As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sThisLine)
                For Each sField As String In FieldNames
                    If sField.Contains(" ") Then
                        Dim sNoSpacekey As String = "," & sField & ":"
                        Dim sReplKey As String = "," & sField.Replace(" ", "_") & ":"
                        sThisLine = sThisLine.Replace(sNoSpacekey, sReplKey)
                    End If
                Next
            End If
            sOutLines.Add(sThisLine)
        Next
        File.WriteAllLines(sTargetFile, sOutLines.ToArray)

    End Sub
    Private Sub LinkLabel36_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel36.LinkClicked
        Dim sSource As String = InputBox("Enter Source File", , "C:\rubbish\qualeLix\Norritor\As CSV\FurtherSplit\reload\MANHOLES.JFL")
        If sSource = "" Then Exit Sub
        ' Target and source are the same file. This works because RemoveJFLFieldNameSpaces reads
        ' every line before WriteAllLines overwrites the file.
        Dim sTarget As String = sSource
        RemoveJFLFieldNameSpaces(sSource, sTarget)
        MessageBox.Show("Done")

    End Sub

    ''' <summary>
    ''' Ordinary least squares. The gradient is (nΣxy − ΣxΣy)/(nΣx² − (Σx)²) and the intercept is
    ''' (ΣyΣx² − ΣxΣxy) over the same denominator. For example, the points (0,1), (1,3), (2,5) give
    ''' n=3, Σx=3, Σx²=5, Σy=9, Σxy=13 and a denominator of 6, so the gradient is 12/6 = 2 and the
    ''' intercept is 6/6 = 1. Y must be at least as long as X. If all the X values are equal the
    ''' denominator is zero, and Double division gives Infinity or NaN rather than an exception.
    ''' </summary>
    Private Function calcBestFit(ByVal X As Double(), ByVal Y As Double(), ByRef dGradient As Double, ByRef dIntercept As Double) As Boolean
        ' X is a list of X values and Y is a list of Y values for a set of points.
        ' Returns the Gradient and Intercept repectively if a straight line is fitted through the set of points
        Dim sumX As Double
        Dim sumX2 As Double
        Dim sumY As Double
        Dim sumXY As Double
        For count As Integer = 0 To X.Length - 1
            sumX = sumX + X(count)
            sumX2 = sumX2 + (X(count) * X(count))
            sumY = sumY + Y(count)
            sumXY = sumXY + (X(count) * Y(count))
        Next
        Dim MyMultiplier As Double = (X.Length * sumX2) - (sumX * sumX)
        Dim Gradient As Double = ((X.Length * sumXY) - (sumY * sumX)) / MyMultiplier
        Dim Intercept As Double = ((sumY * sumX2) - (sumX * sumXY)) / MyMultiplier
        dGradient = Gradient
        dIntercept = Intercept
        Return True
    End Function

    ''' <summary>
    ''' Returns -1 when the source file is missing. Otherwise it fits a line through the rows whose
    ''' field 8 is "11", using field 9 as x and field 2 as y. It then writes out the rows that sit
    ''' more than maxDiff from that line and returns how many there were.
    ''' </summary>
    Private Function ProduceOutLinerReport(ByVal sSourceFile As String, ByVal sTargetFile As String) As Integer
        If File.Exists(sSourceFile) = False Then Return -1
        Dim sLines() As String = File.ReadAllLines(sSourceFile)
        Dim sglv As New List(Of Double)
        Dim StartCNL As New List(Of Double)
        For Each sThisLine As String In sLines
            Dim sface As String = pelritoUtils.getCSVField(8, sThisLine, ",").Trim
            ' Ignore anything not a 11 surface 
            If sface <> "11" Then Continue For
            Dim glv As Double = pelritoUtils.getCSVFieldN(9, sThisLine, ",")
            Dim cnl As Double = pelritoUtils.getCSVFieldN(2, sThisLine, ",")
            sglv.Add(glv)
            StartCNL.Add(cnl)
        Next
        Dim BestFitGrad As Double = 0
        Dim BestFitInter As Double = 0
        calcBestFit(sglv.ToArray, StartCNL.ToArray, BestFitGrad, BestFitInter)
        ' Now go through the file and find any entries that are about 15mm off the line
        Dim w As New StreamWriter(sTargetFile)
        Dim maxDiff As Double = 0.015
        Dim iCount As Integer
        For Each sThisLine As String In sLines
            Dim sface As String = pelritoUtils.getCSVField(8, sThisLine, ",").Trim
            ' Ignore anything not a 11 surface 
            If sface <> "11" Then Continue For
            Dim glv As Double = pelritoUtils.getCSVFieldN(9, sThisLine, ",")
            Dim cnl As Double = pelritoUtils.getCSVFieldN(2, sThisLine, ",")
            ' For example, with a gradient of 2 and an intercept of 1, a glv of 2.000 predicts
            ' 5.000. A cnl of 5.020 is off by 0.020 and is written out; 5.010 is not.
            Dim Predict As Double = BestFitGrad * glv + BestFitInter

            If Math.Abs(cnl - Predict) > maxDiff Then
                w.WriteLine(sThisLine)
                iCount += 1
            End If

        Next
        w.Close()
        Return iCount
    End Function

    Private Sub LinkLabel37_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel37.LinkClicked
        Dim sSource As String = InputBox("Enter Source Profile File", , "C:\rubbish\TorveNo\AssetsToCloud\A12_563543_198094\Profiles\profile (3).csv")
        If sSource = "" Then Exit Sub
        ' The report is written beside the source with "-Out" added to its name. The message shows
        ' the count, or -1 if the source file is missing.
        Dim iOut As Integer = ProduceOutLinerReport(sSource, IO.Path.GetDirectoryName(sSource) & "\" & IO.Path.GetFileNameWithoutExtension(sSource) & "-Out.CSV")
        MessageBox.Show(iOut & "outliers")

    End Sub
    ''' <summary>
    ''' Removes each listed field from every line in turn and writes the result to the target. Lines
    ''' are not checked for type before the fields are removed.
    ''' </summary>
    Private Sub RemoveFieldsForReload(ByVal sSource As String, ByVal sTarget As String)
        Dim sSourceLines() As String = File.ReadAllLines(sSource)
        Dim sFieldsToRemove As New List(Of String)
        sFieldsToRemove.Add("geomlen")
        sFieldsToRemove.Add("llgeom")
        sFieldsToRemove.Add("featclass")
        sFieldsToRemove.Add("company")
        sFieldsToRemove.Add("fielduser")
        sFieldsToRemove.Add("project")
        sFieldsToRemove.Add("jobname")
        sFieldsToRemove.Add("AnnScale")
        sFieldsToRemove.Add("AnnXoffset")
        sFieldsToRemove.Add("AnnYoffset")
        sFieldsToRemove.Add("geomlen")

        Dim w As New StreamWriter(sTarget)
        For Each sThisLine As String In sSourceLines
            For Each sField As String In sFieldsToRemove
                sThisLine = pelritoUtils.RemoveJSONfield(sField, sThisLine)
            Next
            w.WriteLine(sThisLine)
        Next
        w.Close()

    End Sub
    Private Sub LinkLabel38_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel38.LinkClicked
        Dim sSource As String = InputBox("Enter Source JFL File", , "C:\DaldaRix\masterconsoledata\Norritor Daldarix\Temp\Split\modified\ReloadWithNetwork.JFL")
        If sSource = "" Then Exit Sub
        ' The output is written beside the source with "-Reload" added to its name.
        RemoveFieldsForReload(sSource, IO.Path.GetDirectoryName(sSource) & "\" & IO.Path.GetFileNameWithoutExtension(sSource) & "-Reload.JFL")
        MessageBox.Show("done")

    End Sub

#Region "Chainage Marks"
    ''' <summary>
    ''' For every LINESTRING, writes a ChainMarker point at chainage 0 and then at each multiple of
    ''' the spacing that is strictly less than the total length. For example, a length of 250 with a
    ''' spacing of 100 gives marks at 0, 100 and 200. The spacing must be positive, or the loop
    ''' never ends.
    ''' </summary>
    Private Sub GenChainageMarks(ByVal sSource As String, ByVal sTarget As String, ByVal dSpacing As Double)
        Dim sSourceLines() As String = File.ReadAllLines(sSource)
        Dim w As New StreamWriter(sTarget)
        ' The FOID base comes from the clock once for the file and is incremented for each
        ' marker, so markers on different lines never share a FOID.
        Dim newFoid As Long = Date.Now.Ticks
        For Each sThisLine As String In sSourceLines
            Dim geom As String = pelritoUtils.ExtractJSONfield("_GEOM", sThisLine)
            If geom.StartsWith("LINESTRING") Then
                Dim Lst_Points As New List(Of pelritoMaths.dPT3d)
                pelritoMaths.WKTtoPTS(geom, Lst_Points)
                Dim TotalLength As Double = pelritoMaths.CalcTotalLength(Lst_Points, False)
                Dim dCurrCH As Double = 0
                Do While dCurrCH < TotalLength
                    Dim ptNew As New pelritoMaths.dPT3d
                    ptNew = pelritoMaths.CalcXYDownLine(Lst_Points, dCurrCH, 0)
                    ' Taking 90 minus the bearing in degrees swaps between the
                    ' clockwise-from-north and counter-clockwise-from-east conventions. The +90
                    ' below then turns the text square to the line.
                    Dim dBrg As Double = 90 - pelritoMaths.asDegs(pelritoMaths.CalcBearingDownLine(Lst_Points, dCurrCH))
                    ' at that point do two things
                    ' output a marker point
                    dBrg = dBrg + 90
                    ' Wraps the angle into 0–360, turns angles strictly between 90 and 270 by 180
                    ' so the text is not upside down, and then maps the result into −180..180. For
                    ' example, 45 + 90 = 135 is flipped to −45, wrapped to 315, and ends as −45.
                    If dBrg < 0 Then dBrg += 360
                    If dBrg > 360 Then dBrg -= 360
                    If dBrg > 90 And dBrg < 270 Then dBrg -= 180
                    If dBrg < 0 Then dBrg += 360
                    If dBrg > 180 Then dBrg -= 360
                    ' output a text point
                    Dim sLine As String = "{"
                    sLine &= pelritoUtils.mkJSONpair("_CLASS", "ChainMarker") & ","
                    sLine &= pelritoUtils.mkJSONpair("_FOID", "KCHN-" & newFoid.ToString) & ","
                    sLine &= pelritoUtils.mkJSONpair("_GEOM", ptNew.asWKT) & ","
                    sLine &= pelritoUtils.mkJSONpair("Chainage", dCurrCH.ToString("0")) & ","
                    sLine &= pelritoUtils.mkJSONpair("TextAngle", dBrg.ToString("0")) & ","
                    ' Trim removes the trailing comma left after the last pair, so each record
                    ' ends with "},".
                    sLine = sLine.Trim(",") & "},"
                    w.WriteLine(sLine)
                    dCurrCH += dSpacing
                    newFoid += 1
                Loop
            End If
        Next
        w.Close()

    End Sub


    Private Sub LinkLabel39_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel39.LinkClicked
        Dim sSource As String = InputBox("Enter Source JFL File", , "C:\rubbish\TorveNo\source\network\TorveNo Only Nerwork.JFL")
        If sSource = "" Then Exit Sub
        Dim sSpacing As String = InputBox("Enter spacing", , "100")
        If sSpacing = "" Then Exit Sub
        GenChainageMarks(sSource, IO.Path.GetDirectoryName(sSource) & "\" & IO.Path.GetFileNameWithoutExtension(sSource) & "-ChainagePoints.JFL", ToDouble(sSpacing))
        MessageBox.Show("done")

    End Sub
#End Region

#Region "CalteRelaties"

    ''' <summary>
    ''' Copies current lines whose _FOID also appears in the to-fix file, after giving them the
    ''' geometry of the design line whose _FOID contains hyphen-separated field 3 of that FOID. If
    ''' several design lines match, the last one wins. Because the test is a substring match, a
    ''' reference of "12" also matches "123". Lines with no match in the design file are not
    ''' written.
    ''' </summary>
    Private Sub FixCalteRelPotLocations(ByVal sCurrentJFL As String, ByVal sToFixJFL As String, ByVal sDesignJFL As String, ByVal sNewJFL As String)
        Dim sCurrLines() As String = File.ReadAllLines(sCurrentJFL)
        Dim sFixLines() As String = File.ReadAllLines(sToFixJFL)
        Dim sDesignLines() As String = File.ReadAllLines(sDesignJFL)

        Dim w As New StreamWriter(sNewJFL)
        For Each sCurrLine As String In sCurrLines
            Dim bWrite As Boolean = False
            Dim FOID As String = pelritoUtils.ExtractJSONfield("_FOID", sCurrLine)
            Dim bFoundInFix As Boolean = False
            For Each sFixLine As String In sFixLines
                Dim sFixFOID As String = pelritoUtils.ExtractJSONfield("_FOID", sFixLine)
                If sFixFOID = FOID Then bFoundInFix = True
            Next
            If bFoundInFix Then       ' if found in the to fix then find the pot section ref and process
                Dim sPotSecRef As String = pelritoUtils.getCSVField(3, FOID, "-")
                For Each sDesignLine As String In sDesignLines
                    Dim sDesignFOID As String = pelritoUtils.ExtractJSONfield("_FOID", sDesignLine)

                    If sDesignFOID.Contains(sPotSecRef) Then
                        Dim sGeometry As String = pelritoUtils.ExtractJSONfield("_GEOM", sDesignLine)
                        sCurrLine = pelritoUtils.UpdateJSONField("_GEOM", sGeometry, sCurrLine)
                        bWrite = True
                    End If
                Next
            End If
            If bWrite Then w.WriteLine(sCurrLine)
        Next
        w.Close()

    End Sub


    ''' <summary>
    ''' The four prompts map in order to the current file, the to-fix list, the design file and the
    ''' output file.
    ''' </summary>
    Private Sub LinkLabel40_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel40.LinkClicked
        Dim sDesignJFL As String = InputBox("Design JFL", , "C:\rubbish\CalteRelities\SNWE\split\SNWE-GL-Pots.JFL")
        Dim sToFixList As String = InputBox("To Fix List", , "C:\rubbish\CalteRelities\SNWE\split\SNWE-ToFix.JFL")
        Dim sCDPots As String = InputBox("Design JFL", , "C:\rubbish\CalteRelities\SNWE\split\CD-pots.JFL")
        Dim sNewMergeJFL As String = InputBox("Design JFL", , "C:\rubbish\CalteRelities\SNWE\split\SNWE-GL-Pots-v2.JFL")
        FixCalteRelPotLocations(sDesignJFL, sToFixList, sCDPots, sNewMergeJFL)
        MessageBox.Show("Done")
    End Sub

#End Region

#Region "Archiived Site Book copy Outs"


    ''' <summary>
    ''' Looks in the "Archived" subfolder for files that start with the same base name and have the
    ''' same extension. It returns the last non-empty one in the order GetFiles gives, or an empty
    ''' string if there is none. GetFiles throws DirectoryNotFoundException when that folder is
    ''' missing.
    ''' </summary>
    Private Function FindArchiveFile(ByVal sFile As String)
        Dim sFolder As String = IO.Path.GetDirectoryName(sFile)
        Dim sJustName As String = Path.GetFileNameWithoutExtension(sFile)
        Dim sExt As String = Path.GetExtension(sFile)
        Dim sArchFiles As String() = Directory.GetFiles(sFolder & "\Archived", sJustName & "*" & sExt)
        Dim sFound As String = ""
        For Each sAFile As String In sArchFiles
            If pelritoUtils.GetFileLength(sAFile) > 0 Then
                sFound = sAFile
            End If
        Next
        Return sFound

    End Function
    ''' <summary>
    ''' Every matching file whose length is zero or less is overwritten with a non-empty archived
    ''' copy, if one is found. Files that already have content are left alone.
    ''' </summary>
    Private Sub CopyFromArchive(ByVal sFolder As String, ByVal sWild As String)
        Dim sOutFiles As String() = Directory.GetFiles(sFolder, sWild)
        For Each sOutFile As String In sOutFiles
            If pelritoUtils.GetFileLength(sOutFile) <= 0 Then
                Dim sfound As String = FindArchiveFile(sOutFile)
                If sfound <> "" Then
                    CopyFile(sfound, sOutFile)
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Restores empty .jpg files in the chosen folder from its Archived subfolder.
    ''' </summary>
    Private Sub LinkLabel41_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel41.LinkClicked
        Dim sSourceFolder As String = InputBox("Enter Source Folder", , "C:\DaldaRix\K-Store\brarorex")
        If sSourceFolder = "" Then Exit Sub
        CopyFromArchive(sSourceFolder, "*.jpg")
        MessageBox.Show("done")

    End Sub
#End Region


End Class
