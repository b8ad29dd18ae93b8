' Runs one-off data maintenance jobs from link labels on a form; each handler collects paths and
' options through InputBox and then calls a worker routine. Most workers read JFL files line by
' line, where each line holds one JSON feature, pull fields with ExtractJSONfield, and write
' filtered or rewritten lines to new files. Duplicate checks compare the X and Y of _GEOM points
' against fixed distance tolerances. Inspection records are re-linked to master gullies first by
' ID and then by nearest location. LinkLabel55 and LinkLabel59 double as progress displays and are
' refreshed after each record.
Imports System.IO
Imports Ionic.Zip
Imports pelrito.pelritoPostGIS
Imports Newtonsoft.Json.Linq
Imports pelritoJFLtoIceDOCX

Partial Public Class frmExtras
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The first line of the source is read as a header, and only its second tab-separated column
    ''' is kept as the attribute name for every later row. Each later row gives a foid in column 0
    ''' and a value in column 1. Each row yields one file named AddJsonAttribute-&lt;foid&gt;.djc,
    ''' holding the template with its four placeholders replaced by plain text substitution.
    ''' </summary>
    Private Sub CreateAttributeUpdateInstructions(sCompany As String, sSourceCSV As String, sReplayFolder As String)
        Dim sTemplate As String = "{""Command"":""Reflection.Commands.AddJsonAttribute"",""Parameters"":[{""Company"":""<COMPANY>"",""Foid"":""<FOID>"",""Attribute"":""<FIELDNAME>"",""Value"":""<FIELDVAL>""}]}"
        Dim sLines() As String = IO.File.ReadAllLines(sSourceCSV)
        Dim sFieldName As String = ""
        ' CreateDirectory does nothing when the folder already exists, so the job can be rerun
        ' into the same Replay folder.
        Directory.CreateDirectory(sReplayFolder)
        For Each sLine As String In sLines
            ' sFieldName stays empty until a header supplies it. If the header's second column is
            ' empty, the next line is also read as a header rather than as data.
            If sFieldName = "" Then
                sFieldName = getCSVField(1, sLine, vbTab)
            Else
                Dim sFoid As String = getCSVField(0, sLine, vbTab)
                Dim sFieldVal As String = getCSVField(1, sLine, vbTab)
                Dim sData As String = sTemplate
                sData = sData.Replace("<COMPANY>", sCompany)
                sData = sData.Replace("<FOID>", sFoid)
                sData = sData.Replace("<FIELDNAME>", sFieldName)
                sData = sData.Replace("<FIELDVAL>", sFieldVal)
                Dim sReplayScript As String = sReplayFolder & "\AddJsonAttribute-" & sFoid & ".djc"
                WriteCompleteFile(sReplayScript, sData)
            End If

        Next

    End Sub

    Private Sub LinkLabel52_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel52.LinkClicked
        Dim sDefault As String = "C:\rubbish\QuaviNix\Problems\KNGS-02 data\Relevant\Restore\SW-KNGS-02.txt"
        Dim sSourceCSV As String = InputBox("Enter Source CSV ", "", sDefault)
        If sSourceCSV = "" Then Exit Sub
        Dim sDefCO As String = "QuaviNix"
        Dim sCompany As String = InputBox("Enter Company", "", sDefCO)
        If sCompany = "" Then Exit Sub
        ' The Replay folder is placed beside the source file. For example, a source at
        ' C:\data\x.txt gives C:\data\Replay.
        Dim sReplayFolder As String = Path.GetDirectoryName(sSourceCSV) & "\Replay"
        CreateAttributeUpdateInstructions(sCompany, sSourceCSV, sReplayFolder)
        MessageBox.Show("Done")

    End Sub

    ''' <summary>
    ''' Splits sFeatList on "|" and writes one file per entry, named "Build &lt;feature&gt;.tsk" in
    ''' sTaskFolder, whose content is sTaskDef with &lt;FEATUREDEF&gt; replaced. An entry containing
    ''' " AND " is read as a one-word feature name followed by a filter. For example, "Manhole
    ''' featclass='X' AND y!='z'" gives "Build Manhole.tsk" with the definition "featclass='X' AND
    ''' y!='z'". Other entries use the whole trimmed text for both, so "High Friction" gives "Build
    ''' High Friction.tsk".
    ''' </summary>
    Private Sub BuildTaskDefs(sTaskDef As String, sFeatList As String, sTaskFolder As String)
        Dim sList() As String = sFeatList.Split("|")
        For Each sFeatDef As String In sList
            sFeatDef = sFeatDef.Trim
            Dim sFeature As String = sFeatDef
            If sFeature.Contains(" AND ") Then
                sFeature = getCSVField(0, sFeature, " ")
                sFeatDef = getCSVRemainingFields(1, sFeatDef, " ")
            End If
            Dim sTSKName As String = sTaskFolder & "\Build " & sFeature & ".tsk"
            Dim sTaskdata As String = sTaskDef.Replace("<FEATUREDEF>", sFeatDef)
            WriteCompleteFile(sTSKName, sTaskdata)
        Next

    End Sub
    Private Sub LinkLabel53_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel53.LinkClicked

        ' The default task text keeps the <FEATUREDEF> marker that BuildTaskDefs replaces, and the
        ' default feature list uses the "|" separator that it splits on.
        Dim sTaskDef As String = InputBox("Enter Task Def", "", "K-PriberenNI | BuildBackgroundMap | C: \daldarix\masterconsoledata\PriberenNI Daldarix | <FEATUREDEF>")
        If sTaskDef = "" Then Exit Sub
        Dim sFeatList As String = InputBox("Enter FeatureList", "", "Structures | Interceptors | High Friction | LightPosts | Central Reserve | Hard Shoulder | Verge | BoundaryFence | Sign | PriberenGully featclass='PriberenGully' AND jsonvalue(json,'item')='Gully'  | Manhole featclass='PriberenGully' AND jsonvalue(json,'item')!='Gully' | MarkerPost | AssetRoadStud | TreeGroup | Cantilever Gantry | Overbridge | Portal Gantry | Retaining Wall | Underbridge | Underpass | Retaining Wall (Crib Wall)")
        If sFeatList = "" Then Exit Sub
        Dim sTaskFolder As String = InputBox("Enter Target Task Folder", "", "C:\DaldaRix\masterconsoledata\Tasks\PriberenBackgroundGeneration2")
        If sTaskFolder = "" Then Exit Sub
        BuildTaskDefs(sTaskDef, sFeatList, sTaskFolder)
        MessageBox.Show("Done")

    End Sub

    ''' <summary>
    ''' Searches sRoot and all its subfolders for files named like sForm, and asks Yes/No before
    ''' copying sForm over each match. The full-path comparison ignores case, so the source file
    ''' itself is never offered even when it lies inside sRoot.
    ''' </summary>
    Private Sub UpdateFormEverywhere(sForm As String, sRoot As String)
        Dim sFileName As String = Path.GetFileName(sForm)
        Dim sMatches() As String = Directory.GetFiles(sRoot, sFileName, System.IO.SearchOption.AllDirectories)
        For Each sTestFile As String In sMatches
            If sTestFile.ToLower = sForm.ToLower Then
            Else
                Dim sEachFileName As String = Path.GetFileName(sTestFile)
                If sFileName.ToLower = sEachFileName.ToLower Then
                    Dim aResult As DialogResult = MessageBox.Show("Update " & sTestFile, "Replace", MessageBoxButtons.YesNo)
                    If aResult = DialogResult.Yes Then
                        CopyFile(sForm, sTestFile)
                    End If
                End If
            End If
        Next

    End Sub
    Private Sub LinkLabel54_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel54.LinkClicked
        Dim sDefaultForms As String
        Dim sDefaultRoot As String
        sDefaultForms = "C:\rubbish\Vet TB Tests\Gold Forms\OnSiteDay1.JSN"
        sDefaultRoot = "C:\DaldaRix\Docs\Webdata"
        Dim sForm As String = InputBox("Enter Form Path", "", sDefaultForms)
        Dim sRoot As String = InputBox("Enter Portal Config Root", "", sDefaultRoot)
        ' Both prompts are shown before this check, so cancelling the first prompt still shows the
        ' second before the handler ends.
        If sForm = "" Then Exit Sub
        UpdateFormEverywhere(sForm, sRoot)

    End Sub

    ''' <summary>
    ''' Returns True when an already accepted line lies closer than dTol to sGEOM, using X and Y
    ''' only, and carries a different value in sDateField. A nearby line with the same date value
    ''' does not count, so two records at one spot with equal dates both survive RemoveDuplicates.
    ''' The scan stops at the first qualifying line.
    ''' </summary>
    Private Function CloseByExists(sNewLines As List(Of String), sGEOM As String, sDateField As String, sCapDate As String, dTol As Double) As Boolean
        Dim dptA As New dPT3d(sGEOM)
        For Each sJSON As String In sNewLines
            Dim sTestGeom As String = ExtractJSONfield("_GEOM", sJSON)
            Dim dptB As New dPT3d(sTestGeom)
            Dim dist As Double = GetDist(dptA.X, dptA.Y, dptB.X, dptB.Y)
            If dist < dTol Then
                Dim sTestDate As String = ExtractJSONfield(sDateField, sJSON)
                If sTestDate = sCapDate Then
                Else
                    Return True
                End If
            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' Returns True on the first line whose geometry is closer than dTol in X and Y. Unlike
    ''' CloseByExists, it applies no date test. An empty array gives False.
    ''' </summary>
    Private Function CloseByExists2(sNewLines() As String, sGEOM As String, dTol As Double) As Boolean
        Dim dptA As New dPT3d(sGEOM)
        For Each sJSON As String In sNewLines
            Dim sTestGeom As String = ExtractJSONfield("_GEOM", sJSON)
            Dim dptB As New dPT3d(sTestGeom)
            Dim dist As Double = GetDist(dptA.X, dptA.Y, dptB.X, dptB.Y)
            If dist < dTol Then
                Return True
            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' Writes to sTarget each line of sJFL2 that has no point of sJFL1 within 12 units, after
    ''' setting isDuplicate to False on it. Lines without _GEOM are skipped and written nowhere. The
    ''' target is deleted first because output is appended line by line. Every line of sJFL2 is
    ''' compared against every line of sJFL1.
    ''' </summary>
    Private Sub MergeWithoutDuplicates(sJFL1 As String, sJFL2 As String, sTarget As String)
        DeleteFile(sTarget)
        Dim sGullies1() As String = File.ReadAllLines(sJFL1)
        Dim sGullies2() As String = File.ReadAllLines(sJFL2)
        Dim iNumGullies As Integer = sGullies2.Length
        Dim iNumDone As Integer = 0
        For Each sLine As String In sGullies2
            Dim sTestGeom As String = ExtractJSONfield("_GEOM", sLine)
            If sTestGeom = "" Then Continue For
            Dim sDup As String = "False"
            If CloseByExists2(sGullies1, sTestGeom, 12) Then
                sDup = "True"
            Else
                sLine = UpdateJSONField("isDuplicate", "False", sLine)
            End If
            If sDup = "False" Then
                File.AppendAllText(sTarget, sLine & Environment.NewLine)
            End If


            ' The counter counts only lines with a geometry, so the display can end below the
            ' total.
            iNumDone += 1
            LinkLabel55.Text = iNumDone & "/" & iNumGullies
            Console.WriteLine(LinkLabel55.Text)
            LinkLabel55.Refresh()

        Next
    End Sub

    ''' <summary>
    ''' Walks sJFL1 in file order. Lines without _GEOM, or whose _CLASS is not sSingleFeature, are
    ''' skipped and written to neither output. A matching line becomes a duplicate when a kept line
    ''' lies within 6 units and has a different date. Duplicates are styled Red,3 and go to the
    ''' discarded file; other lines are kept, added to lstNewLines and written to the clean file.
    ''' Later lines are compared only with kept lines, so file order decides which of two nearby
    ''' records survives.
    ''' </summary>
    Private Sub RemoveDuplicates(sJFL1 As String, sSingleFeature As String, sDateField As String, sCleanJFL As String, sDiscardedJFL As String)

        ' Both outputs are deleted first because lines are appended with AppendAllText.
        DeleteFile(sCleanJFL)
        DeleteFile(sDiscardedJFL)
        Dim sGullies() As String = File.ReadAllLines(sJFL1)
        Dim lstNewLines As New List(Of String)
        Dim iNumGullies As Integer = sGullies.Length
        Dim iNumDone As Integer = 0
        For Each sLine As String In sGullies
            Dim sDup As String = "False"
            Dim sTestGeom As String = ExtractJSONfield("_GEOM", sLine)
            Dim sTestClass As String = ExtractJSONfield("_CLASS", sLine)
            Dim sTestDate As String = ExtractJSONfield(sDateField, sLine)
            If sTestGeom = "" Then Continue For
            If Not sTestClass = sSingleFeature Then
            Else
                If CloseByExists(lstNewLines, sTestGeom, sDateField, sTestDate, 6) Then
                    sDup = "True"
                    sLine = UpdateJSONField("_STYLE", "Red,3", sLine)
                Else
                    lstNewLines.Add(sLine)
                End If
                ' isDuplicate is written on both outputs, so each line records which file it went
                ' to.
                sLine = UpdateJSONField("isDuplicate", sDup, sLine)
                If sDup = "False" Then
                    File.AppendAllText(sCleanJFL, sLine & Environment.NewLine)
                Else
                    File.AppendAllText(sDiscardedJFL, sLine & Environment.NewLine)
                    pauseForMilliSecs(10)
                End If

                ' Only lines of the selected class are counted, so the display may finish below
                ' iNumGullies.
                iNumDone += 1
                LinkLabel55.Text = iNumDone & "/" & iNumGullies
                LinkLabel55.Refresh()

            End If

        Next
    End Sub


    ''' <summary>
    ''' Rewrites sJFL1 in place. Every line is read into memory before the StreamWriter opens,
    ''' because opening it truncates the file.
    ''' </summary>
    Private Sub FixLatLongs(sJFL1 As String)
        Dim sGullies() As String = File.ReadAllLines(sJFL1)
        Dim fs As New StreamWriter(sJFL1)
        Dim latLngConverter As JFLtoASCII = New JFLtoASCII
        For Each sLine As String In sGullies
            Dim sTestGeom As String = ExtractJSONfield("_GEOM", sLine)
            Dim dptData As New dPT3d(sTestGeom)
            ' A geometry whose X is below 180 is taken as longitude in degrees and converted to
            ' easting/northing. Lines without a geometry and larger X values pass through unchanged.
            If sTestGeom <> "" And dptData.X < 180 Then
                Dim dptEN As dPT3d = latLngConverter.quickLatLngtoEN(dptData)
                sTestGeom = dptEN.asWKT
                sLine = UpdateJSONField("_GEOM", sTestGeom, sLine)
            End If
            fs.WriteLine(sLine)
        Next
        fs.Close()

    End Sub

    Private Sub LinkLabel55_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel55.LinkClicked
        Dim sJFL1 As String = InputBox("Enter JFL", "", "C:\rubbish\Ralvozo\Cleanse2022\ToLoad2022-MissingFromMaster.JFL")
        If sJFL1 = "" Then Exit Sub
        Dim sSingleFeature As String = InputBox("Feature", "", "gullyplus_1")
        Dim sDateField As String = InputBox("Datefield", "", "capturedat")
        ' Coordinates are converted before the duplicate pass, so that the distances in
        ' RemoveDuplicates are measured on converted easting/northing values.
        FixLatLongs(sJFL1)
        ' The last four characters, the extension, are replaced. For example, C:\a\Run.JFL gives
        ' C:\a\Run-Clean.JFL and C:\a\Run-Discarded.JFL. A path shorter than four characters makes
        ' Substring throw.
        Dim sCleanJFL As String = sJFL1.Substring(0, sJFL1.Length - 4) & "-Clean.JFL"
        Dim sDiscaredJFL As String = sJFL1.Substring(0, sJFL1.Length - 4) & "-Discarded.JFL"
        RemoveDuplicates(sJFL1, sSingleFeature, sDateField, sCleanJFL, sDiscaredJFL)
    End Sub

    Private Sub LinkLabel56_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel56.LinkClicked
        Dim sJFL1 As String = InputBox("Enter JFL", "", "C:\rubbish\Ralvozo\Cleanse2022Jun\OldForm.JFL")
        Dim sJFL2 As String = InputBox("UPRN JFL", "", "C:\rubbish\Ralvozo\Cleanse2022Jun\Network.JFL")
        Dim sJFLNew As String = InputBox("Final JFL", "", "C:\rubbish\Ralvozo\Cleanse2022Jun\ToLoad2022jun.JFL")
        Dim c As New clsCustomisations
        If sJFL1 = "" Then Exit Sub
        ' The matching itself is done by clsCustomisations. This handler only gathers the three
        ' paths and stops when the first one is empty.
        c.MatchToUSPN(sJFL1, sJFL2, sJFLNew, True)

    End Sub

    Private Sub LinkLabel57_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel57.LinkClicked
        Dim sJFL1 As String = InputBox("Master JFL", "", "C:\rubbish\Ralvozo\Cleanse2022\ToLoad2022.JFL")
        Dim sJFL2 As String = InputBox("Additional JFL", "", "C:\rubbish\Ralvozo\Cleanse2022\oldStyleGullyPlus\Historic.jfl")
        If sJFL1 = "" Then Exit Sub
        ' The output is named after the master file. For example, Master.JFL gives
        ' Master-MissingFromMaster.JFL, which receives the additional lines that have no master
        ' point nearby.
        Dim sTarget As String = sJFL1.Substring(0, sJFL1.Length - 4) & "-MissingFromMaster.JFL"
        MergeWithoutDuplicates(sJFL1, sJFL2, sTarget)
    End Sub

    ''' <summary>
    ''' Returns True when any accepted point is strictly closer than dMinDist in X and Y. An empty
    ''' list gives False, so the first candidate inside the polygon is always accepted.
    ''' </summary>
    Private Function ToCloseToExisting(dptNewGuess As dPT3d, dptNewGuesses As List(Of dPT3d), dMinDist As Double)
        For Each dptTest As dPT3d In dptNewGuesses
            Dim dDist As Double = GetDist(dptNewGuess.X, dptNewGuess.Y, dptTest.X, dptTest.Y)
            If dDist < dMinDist Then
                Return True
            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' Draws random points in the polygon's bounding rectangle and keeps those inside the polygon
    ''' that are not too close to earlier points. iCount counts every attempt, accepted or not, and
    ''' resets once it passes iNumPoints*10. Each reset halves the spacing, so that a crowded
    ''' polygon can still reach the requested count. Kept points are then written as Tree features,
    ''' one per line.
    ''' </summary>
    Private Function GenerateRandomData(sJFL As String, sPOLY As String, iNumPoints As Integer)
        Dim dMinDist As Double = 10
        Dim dptsPoly As New List(Of dPT3d)
        WKTtoPTS(sPOLY, dptsPoly)
        Dim dRect As dRECT3d = GetNodeListRectangle(dptsPoly)
        Dim dWidth As Double = dRect.pUR.X - dRect.pLL.X
        Dim dHeight As Double = dRect.pUR.Y - dRect.pLL.Y
        Dim R As Random = New Random()
        Dim I As Int16
        Dim dptsGenerated As New List(Of dPT3d)
        Dim iCount As Integer
        Dim iMaxCount = iNumPoints * 10
        While I < iNumPoints
            Dim dX As Double = R.NextDouble * dWidth
            Dim dY As Double = R.NextDouble * dHeight
            Dim dptNewGuess As New dPT3d(dRect.pLL.X + dX, dRect.pLL.Y + dY, 0)
            If PointInActualPolygon(dptNewGuess, dptsPoly) Then
                If Not ToCloseToExisting(dptNewGuess, dptsGenerated, dMinDist) Then
                    dptsGenerated.Add(dptNewGuess)
                    I += 1
                End If
            End If
            iCount += 1
            ' With 100 points requested, the spacing drops from 10 to 5 after 1001 attempts since
            ' the last reset, then to 2.5 after the next 1001 attempts, and so on.
            If iCount > iMaxCount Then
                dMinDist = dMinDist / 2
                iCount = 0
            End If
        End While

        Dim fs As New StreamWriter(sJFL)
        ' FOIDs start at the current tick count and rise by one per point, so a single run yields
        ' consecutive, distinct values.
        Dim lFOID As Long = Now.Ticks
        For Each dPT As dPT3d In dptsGenerated
            Dim sJSON As String = "{"
            sJSON = sJSON & mkJSONpair("_CLASS", "Tree") & ","
            sJSON = sJSON & mkJSONpair("_FOID", lFOID.ToString) & ","
            sJSON = sJSON & mkJSONpair("_GEOM", dPT.asWKT) & ","
            ' Trim drops the comma after the last pair before the closing brace is added. Each
            ' line then ends with "},", as FormatAsGullyInspections also produces.
            sJSON = sJSON.Trim(",") & "},"
            fs.WriteLine(sJSON)
            lFOID += 1
        Next
        fs.Close()

    End Function

    Private Sub LinkLabel58_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel58.LinkClicked
        Dim sPOLY As String = InputBox("Source POLY GEOM", "", "POLYGON(545078.1327196 267133.7963878 0.000,545461.7309568 266692.0975527 0.000,545603.1958295 266813.1629333 0.000,545502.2944645 266906.6325351 0.000,545758.1700595 267121.6592945 0.000,545668.5926831 267228.6035187 0.000,545651.4182673 267264.6251854 0.000,545434.0925302 267382.4176299 0.000,545216.4947015 267260.5935421 0.000,545078.1327196 267133.7963878 0.000)")
        Dim sJFL As String = InputBox("Target JFL", "", "c:\temp\Forest.JFL")
        Dim iNumPoints As String = InputBox("NumPoints", "", "100")
        GenerateRandomData(sJFL, sPOLY, ToInt(iNumPoints))
        MessageBox.Show("done")
    End Sub

    ''' <summary>
    ''' Keeps only GullyInspect lines from the dump (the first argument). Each historic line is then
    ''' looked up among them by matching its foid to GullyID and its InspDate to the collected
    ''' InspDate, or to CaptureDate when InspDate is empty. Historic lines with no such match are
    ''' written to sMissingJFL. All comparisons are exact string matches, so a date written in
    ''' another format counts as missing.
    ''' </summary>
    Private Sub CompareHistoricGulloies(sJFLDump As String, sJFLHistoric As String, sMissingJFL As String)
        Dim sCandidates() As String = System.IO.File.ReadAllLines(sJFLDump)
        Dim sDumpedData() As String = System.IO.File.ReadAllLines(sJFLHistoric)
        Dim lstGullies As New List(Of String)
        Dim fs As StreamWriter

        For Each sLine As String In sCandidates
            Dim sTestClass = ExtractJSONfield("_CLASS", sLine)
            If sTestClass = "GullyInspect" Then
                lstGullies.Add(sLine)
            End If
        Next
        fs = New StreamWriter(sMissingJFL)
        Dim iNumGullies As Integer = 0
        Dim iNumMissing As Integer = 0
        For Each sLine As String In sDumpedData
            Dim sTestFOID As String = ExtractJSONfield("foid", sLine)
            Dim sTestDate As String = ExtractJSONfield("InspDate", sLine)
            Dim bFound As Boolean = False
            For Each sCollected As String In lstGullies
                Dim sGullyID As String = ExtractJSONfield("GullyID", sCollected)
                If sTestFOID = sGullyID Then
                    Dim sInspDate As String = ExtractJSONfield("InspDate", sCollected)
                    If sInspDate = "" Then
                        sInspDate = ExtractJSONfield("CaptureDate", sCollected)
                    End If
                    If sTestDate = sInspDate Then
                        bFound = True
                    End If
                End If
                ' The search for a historic line stops at its first matching collected record.
                If bFound Then Exit For
            Next
            If Not bFound Then
                fs.WriteLine(sLine)
                iNumMissing += 1
            End If
            iNumGullies += 1
            ' The display shows how many historic lines have been processed, not how many are
            ' missing.
            LinkLabel59.Text = iNumGullies.ToString
            LinkLabel59.Refresh()


        Next
        fs.Close()

    End Sub
    Private Sub LinkLabel59_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel59.LinkClicked
        Dim sJFLHistoric As String = InputBox("HIstotic JFL", "", "C:\rubbish\Ralvozo\Cleanse2022inspections\Historic.jfl")
        Dim sJFLDump As String = InputBox("Dump JFL", "", "C:\rubbish\Ralvozo\Cleanse2022inspections\IISGEN FULL DB DUMP 13Feb2022.JFL")
        Dim sMissingJFL As String = InputBox("Report JFL", "", "C:\rubbish\Ralvozo\Cleanse2022inspections\MissingFromDump.JFL")
        If sJFLHistoric = "" Then Exit Sub
        If sJFLDump = "" Then Exit Sub
        If sMissingJFL = "" Then Exit Sub

        CompareHistoricGulloies(sJFLDump, sJFLHistoric, sMissingJFL)
        MessageBox.Show("done")

    End Sub

    ''' <summary>
    ''' Adds the "Y22-" prefix before comparing with master FOIDs. For example, "1234" is looked up
    ''' as "Y22-1234", and that prefixed value is returned through sNewGullyID. On failure
    ''' sNewGullyID is left unchanged.
    ''' </summary>
    Private Function inMasterList(sFindID As String, lstQuickGulloes As List(Of clsQuickJFL), ByRef sNewGullyID As String) As Boolean
        Dim sFindFOID As String = "Y22-" & sFindID
        For Each qLine As clsQuickJFL In lstQuickGulloes
            If qLine.sFOID = sFindFOID Then
                sNewGullyID = sFindFOID
                Return True
            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' Finds the master entry nearest in X and Y to the line's _GEOM, considering only entries
    ''' closer than 12 units. dbestDist shrinks on each improvement, so the final pick is the
    ''' closest entry, and the first one wins a tie. The parent FOID is taken from that entry's
    ''' stored line.
    ''' </summary>
    Private Function MatchToClosestGully(sFindLine As String, lstQuickGulloes As List(Of clsQuickJFL), ByRef sNewGullyID As String) As Boolean
        Dim sGeom As String = ExtractJSONfield("_GEOM", sFindLine)
        Dim dptFind As New dPT3d(sGeom)
        Dim sBestGully As String = ""
        Dim dbestDist As Double = 12
        For Each qLine As clsQuickJFL In lstQuickGulloes
            Dim dist As Double = GetDist(qLine.dPT.X, qLine.dPT.Y, dptFind.X, dptFind.Y)
            If dist < dbestDist Then
                dbestDist = dist
                sBestGully = qLine.sLine
            End If
        Next
        If sBestGully = "" Then
            Return False
        Else
            sNewGullyID = ExtractJSONfield("_FOID", sBestGully)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Builds one GullyInspections line from any of the source inspection classes. It fills gaps
    ''' between naming schemes, reading InspectionDate and InspectionTime when InspDate and InspTime
    ''' are absent. The caller's parent foid is stored as GullyFoid, and DefectPhoto is stored as
    ''' Photo1.
    ''' </summary>
    Private Function FormatAsGullyInspections(sNewParentFoid As String, sLine As String) As String
        Dim sNewLine As String = "{"
        Dim sFoid As String = ExtractJSONfield("_FOID", sLine)
        Dim sGEOM As String = ExtractJSONfield("_GEOM", sLine)
        Dim fielduser As String = ExtractJSONfield("fielduser", sLine)
        Dim jobname As String = ExtractJSONfield("jobname", sLine)
        Dim IpspDate As String = ExtractJSONfield("InspDate", sLine)
        Dim InspTime As String = ExtractJSONfield("InspTime", sLine)
        Dim Access As String = ExtractJSONfield("Access", sLine)
        Dim SiltLevel As String = ExtractJSONfield("SiltLevel", sLine)
        Dim Cleaned As String = ExtractJSONfield("Cleaned", sLine)
        Dim Defect As String = ExtractJSONfield("Defect", sLine)
        Dim Photo1 As String = ExtractJSONfield("DefectPhoto", sLine)
        ' A missing Access is inferred from Cleaned: "Yes" gives "Yes", and anything else gives
        ' "Unknown".
        If Access = "" Then
            If Cleaned = "Yes" Then
                Access = "Yes"
            Else
                Access = "Unknown"
            End If
        End If

        If IpspDate = "" Then
            IpspDate = ExtractJSONfield("InspectionDate", sLine)
        End If

        If InspTime = "" Then
            InspTime = ExtractJSONfield("InspectionTime", sLine)

        End If
        ' Only SiltLevel, Cleaned and Defect receive "Unknown" when empty. fielduser and jobname
        ' stay empty when missing.
        If fielduser = "" Or jobname = "" Or IpspDate = "" Or InspTime = "" Or Access = "" Or SiltLevel = "" Or Cleaned = "" Or Defect = "" Then
            fielduser = fielduser
            If SiltLevel = "" Then SiltLevel = "Unknown"
            If Cleaned = "" Then Cleaned = "Unknown"
            If Defect = "" Then Defect = "Unknown"

        End If
        ' The length is compared with "10" after conversion to a number. A 10-character date is
        ' parsed by ToDate and rewritten as day, abbreviated month name and four-digit year; other
        ' lengths are passed on unchanged.
        If IpspDate.Length = "10" Then
            IpspDate = ToDate(IpspDate).ToString("dd/MMM/yyyy")
        End If
        Dim capdat As Date = ToDate(IpspDate & " " & InspTime)
        ' kcapdate joins date and time as yyyy-MM-ddTHH:mm:ss with a literal "Z" appended. No time
        ' zone conversion is made.
        Dim capdatStr As String = capdat.ToString("yyyy-MM-dd") & "T" & capdat.ToString("HH:mm:ss") & "Z"
        sNewLine = sNewLine & mkJSONpair("_FOID", sFoid) & ","
        sNewLine = sNewLine & mkJSONpair("_CLASS", "GullyInspections") & ","
        sNewLine = sNewLine & mkJSONpair("_GEOM", sGEOM) & ","
        sNewLine = sNewLine & mkJSONpair("fielduser", fielduser) & ","
        sNewLine = sNewLine & mkJSONpair("kcapdate", capdatStr) & ","
        sNewLine = sNewLine & mkJSONpair("jobname", jobname) & ","
        sNewLine = sNewLine & mkJSONpair("GullyFoid", sNewParentFoid) & ","
        sNewLine = sNewLine & mkJSONpair("InspectionDate", IpspDate) & ","
        sNewLine = sNewLine & mkJSONpair("InspectionTime", InspTime) & ","
        sNewLine = sNewLine & mkJSONpair("Access", Access) & ","
        sNewLine = sNewLine & mkJSONpair("SiltLevel", SiltLevel) & ","
        sNewLine = sNewLine & mkJSONpair("Cleaned", Cleaned) & ","
        sNewLine = sNewLine & mkJSONpair("Defect", Defect) & ","
        sNewLine = sNewLine & mkJSONpair("Photo1", Photo1) & ","
        sNewLine = sNewLine.Trim(",") & "},"
        Return sNewLine

    End Function
    ''' <summary>
    ''' Loads the master lines as clsQuickJFL entries, skipping those whose sCLASS is empty. Dump
    ''' lines of the three inspection classes are then matched to a parent and written in the
    ''' GullyInspections layout. Lines of other classes are neither written nor counted as dropped.
    ''' Each match scans the whole master list.
    ''' </summary>
    Private Sub ProduceCleanInspectionList(sJFLDump As String, sMasterGullyJFL As String, sInspectionReloadJFL As String)

        Dim sMasterGulloies() As String = File.ReadAllLines(sMasterGullyJFL)
        Dim lstQuickGulloes As New List(Of clsQuickJFL)
        Dim sDumpedData() As String = File.ReadAllLines(sJFLDump)
        Dim fs As New StreamWriter(sInspectionReloadJFL)
        Dim iNumRead As Integer = 0
        Dim iNumDropped As Integer = 0
        For Each sLine As String In sMasterGulloies
            Dim qJFL As New clsQuickJFL(sLine)
            If Not qJFL.sCLASS = "" Then lstQuickGulloes.Add(qJFL)
        Next
        For Each sLine As String In sDumpedData

            Dim bCandidate As Boolean = False
            Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
            Dim sNewDefectLine As String = ""
            Dim sNewParentFoid As String = ""
            If sClass = "GullyInspect" Then bCandidate = True
            If sClass = "GullyInspectPlus" Then bCandidate = True
            If sClass = "GullyInspections" Then bCandidate = True
            If bCandidate Then
                Dim sGullyID As String = ExtractJSONfield("GullyID", sLine)
                ' GullyFoid is read when GullyID is empty, covering records already in the newer
                ' layout.
                If sGullyID = "" Then sGullyID = ExtractJSONfield("GullyFoid", sLine)
                If sGullyID = "" Then sGullyID = sGullyID
                ' A match by ID is tried before a match by location. Inspections that match
                ' neither way are dropped, and iNumDropped counts them.
                If inMasterList(sGullyID, lstQuickGulloes, sNewParentFoid) Then
                    sNewDefectLine = FormatAsGullyInspections(sNewParentFoid, sLine)
                ElseIf MatchToClosestGully(sLine, lstQuickGulloes, sNewParentFoid) Then
                    sNewDefectLine = FormatAsGullyInspections(sNewParentFoid, sLine)
                Else
                    sNewDefectLine = ""
                    iNumDropped += 1
                End If
            End If
            If Not sNewDefectLine = "" Then fs.WriteLine(sNewDefectLine)

            ' iNumRead counts every dump line, whatever its class, and goes to the console as
            ' progress.
            iNumRead += 1
            Console.WriteLine(iNumRead.ToString)
        Next
        fs.Close()
    End Sub

    Private Sub LinkLabel60_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel60.LinkClicked
        Dim sJFLDump As String = InputBox("Dump JFL", "", "C:\rubbish\Ralvozo\Cleanse2022inspections\IISGEN FULL DB DUMP 13Feb2022.JFL")
        Dim sMasterGullyJFL As String = InputBox("Master Gully List JFL", "", "C:\rubbish\Ralvozo\Cleanse2022inspections\ToLoad2022D.JFL")
        Dim sInspectionReloadJFL As String = InputBox("Master Gully List JFL", "", "C:\rubbish\Ralvozo\Cleanse2022inspections\ToLoadInspections2022.JFL")
        ' Only the dump and output paths are checked before the job runs.
        If sJFLDump = "" Then Exit Sub
        If sInspectionReloadJFL = "" Then Exit Sub
        ProduceCleanInspectionList(sJFLDump, sMasterGullyJFL, sInspectionReloadJFL)
    End Sub

End Class
