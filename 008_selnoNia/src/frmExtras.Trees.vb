' Link handlers on the form run one-off conversions of JFL files, where each line holds one
' JSON-style record that is read and written through pelritoUtils field helpers. One handler
' copies a zone file and edits the copy. Another splits tree records into a TreeLocation file and
' a TreeInspection file, pairing each tree with a condition row. A third reduces inspection
' records to assets, shrinking small polygons to points and keeping one record per geometry. The
' last joins the JFL files of a folder and keeps only the assets near site points.
Imports System.IO
Imports fenveNia

Partial Public Class frmExtras
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Matching ignores case through ToUpper. Only three-letter names plus APRIL, JUNE and SEPT are
    ''' recognised, so "March" or an empty string returns Nothing.
    ''' </summary>
    Private Function SetToFullMonthName(sShortMonth As String) As String
        Dim sType As String = sShortMonth.ToUpper
        Select Case sType
            Case "JAN"
                Return "January"
            Case "FEB"
                Return "February"
            Case "MAR"
                Return "March"
            Case "APR", "APRIL"
                Return "April"
            Case "MAY"
                Return "May"
            Case "JUN", "JUNE"
                Return "June"
            Case "JUL"
                Return "July"
            Case "AUG"
                Return "August"
            Case "SEP", "SEPT"
                Return "September"
            Case "OCT"
                Return "October"
            Case "NOV"
                Return "November"
            Case "DEC"
                Return "December"
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' The source is copied first and every later edit targets the copy, so the source file is left
    ''' as it was. The edits run in the order written, and each passes its name and one parameter to
    ''' UpdateJFLbyFunction.
    ''' </summary>
    Private Sub LinkLabel69_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel69.LinkClicked
        Dim sCompanny As String = InputBox("Enter Company", , "NorthvaleDC")
        Dim sZoneJFL = InputBox("Enter Source  JFL", , "C:\rubbish\NorthvaleDC\Zones.JFL")
        Dim sNewZoneJFL = InputBox("Enter Source  JFL", , "C:\rubbish\NorthvaleDC\ZoneUpload.JFL")
        pelritoUtils.CopyFile(sZoneJFL, sNewZoneJFL)
        UpdateJobHeaderComponet(sNewZoneJFL, "Company", sCompanny)
        UpdateJFLbyFunction("FixEsriFOID", sNewZoneJFL, "NVDC")
        UpdateJFLbyFunction("FixFeatureClass", sNewZoneJFL, "Zone")
        UpdateJFLbyFunction("SetZoneID", sNewZoneJFL, "tree_zone_")
        UpdateJFLbyFunction("SetInspector", sNewZoneJFL, "north_sout|N:Alan Green,S:Mary Brown")
        UpdateJFLbyFunction("SetInspFreq", sNewZoneJFL, "frequency")
        UpdateJFLbyFunction("SetInspMonth", sNewZoneJFL, "survey_mon")
        UpdateJFLbyFunction("RemoveValue", sNewZoneJFL, "mi_style")
        MessageBox.Show("Done")
    End Sub

    ''' <summary>
    ''' Scans every line for a Tree record with the same TreeNum and a non-empty
    ''' Structural_Condition or StructuralComments, and returns the last such line or an empty
    ''' string. sError is empty only on exactly one match; otherwise it reports the count, for
    ''' example "2 Matches for Tree17", with no space before the number.
    ''' </summary>
    Private Function FindSecondaryRow(sFindTreeNum As String, slines As String(), ByRef sError As String) As String
        FindSecondaryRow = ""
        Dim iMatchCnt As Integer = 0
        sError = ""
        For Each sline In slines
            Dim sClass = pelritoUtils.ExtractJSONfield("_CLASS", sline)
            Dim sStructuralCondition = pelritoUtils.ExtractJSONfield("Structural_Condition", sline)
            Dim sStructuralComment = pelritoUtils.ExtractJSONfield("StructuralComments", sline)
            If sClass = "Tree" Then
                Dim sTreeNum = pelritoUtils.ExtractJSONfield("TreeNum", sline)
                Dim sTreeSpecies = pelritoUtils.ExtractJSONfield("TreeSpecies", sline)
                If sTreeNum = sFindTreeNum And (sStructuralCondition <> "" Or sStructuralComment <> "") Then
                    iMatchCnt += 1
                    FindSecondaryRow = sline
                End If
            End If
        Next
        If iMatchCnt = 0 Then sError = "No Matches for Tree" & sFindTreeNum
        If iMatchCnt > 1 Then sError = iMatchCnt & " Matches for Tree" & sFindTreeNum
    End Function
    ''' <summary>
    ''' Copies the identifying fields and geometry of the main tree line into a TreeLocation record
    ''' that keeps the tree's _FOID, so inspection records can refer back to it.
    ''' </summary>
    Private Function BuildAssetLine(sMain As String, sSecondary As String)
        Dim sNewLine As String = "{"
        Dim sFOID = pelritoUtils.ExtractJSONfield("_FOID", sMain)
        sNewLine &= pelritoUtils.mkJSONpair("_CLASS", "TreeLocation") & ","
        sNewLine &= pelritoUtils.mkJSONpair("_FOID", sFOID) & ","
        sNewLine &= pelritoUtils.mkJSONpair("_GEOM", pelritoUtils.ExtractJSONfield("_GEOM", sMain)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("Prefix", pelritoUtils.ExtractJSONfield("Prefix", sMain)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("TreeNum", pelritoUtils.ExtractJSONfield("TreeNum", sMain)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("TreeSpecies", pelritoUtils.ExtractJSONfield("TreeSpecies", sMain)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("EDITTED", pelritoUtils.ExtractJSONfield("EDITTED", sMain)) & ","
        ' Trim removes the comma after the last pair before the brace closes; the finished line
        ' still ends in a comma, like the other builders' output.
        sNewLine = sNewLine.Trim(",") & "},"
        Return sNewLine
    End Function
    Private Function BuildInspectionLine(sMain As String, sSecondary As String)
        Dim sNewLine As String = "{"
        Dim sFOID = pelritoUtils.ExtractJSONfield("_FOID", sMain)
        sNewLine &= pelritoUtils.mkJSONpair("_CLASS", "TreeInspection") & ","
        ' The inspection gets the tree's _FOID plus "-Ins1" and stores the plain _FOID as
        ' ParentFOID, which ties it to the TreeLocation line built from the same tree.
        sNewLine &= pelritoUtils.mkJSONpair("_FOID", sFOID & "-Ins1") & ","
        sNewLine &= pelritoUtils.mkJSONpair("_GEOM", pelritoUtils.ExtractJSONfield("_GEOM", sMain)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("Prefix", pelritoUtils.ExtractJSONfield("Prefix", sMain)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("TreeNum", pelritoUtils.ExtractJSONfield("TreeNum", sMain)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("EDITTED", pelritoUtils.ExtractJSONfield("EDITTED", sMain)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("ParentFOID", sFOID) & ","

        Dim sMainFields As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sMain)
        Dim sAllowed = "TreeSpecies,Height,StemCnt,StemDia1,StemDia2,StemDia3,StemDia4,StemDia5,EstDia,Life stage,RootRadius,CrownSprd,EvenSprd,NorthSprd,EastSprd,SouthSprd,WestSprd,CrownClr"
        For Each sfieldname In sMainFields
            ' Contains is a substring test on the comma-joined list, so any name that appears
            ' inside the list passes, for instance "Dia1" as well as "StemDia1".
            If sAllowed.Contains(sfieldname) Then
                Dim sValue As String = pelritoUtils.ExtractJSONfield(sfieldname, sMain)
                sNewLine &= pelritoUtils.mkJSONpair(sfieldname, sValue) & ","
            End If
        Next

        Dim sSecondaryFields As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sSecondary)
        Dim sSecAllowed = "Structural_Condition,Physiological_Condition,Retention_Category,RetentionClass,StructuralComments,WorkRecommendations,WorkPriority"
        For Each sfieldname In sSecondaryFields
            If sSecAllowed.Contains(sfieldname) Then
                Dim sValue As String = pelritoUtils.ExtractJSONfield(sfieldname, sSecondary)
                ' Underscores are stripped from the copied secondary names, so
                ' Structural_Condition is written as StructuralCondition.
                sfieldname = sfieldname.Replace("_", "")
                sNewLine &= pelritoUtils.mkJSONpair(sfieldname, sValue) & ","
            End If
        Next

        sNewLine = sNewLine.Trim(",") & "},"
        Return sNewLine
    End Function
    ''' <summary>
    ''' The whole source is loaded because FindSecondaryRow rescans every line for each tree, so the
    ''' work grows with the square of the line count. A tree needs TreeNum, TreeSpecies and StemCnt
    ''' to be written, and each such tree yields one asset line and one inspection line in matching
    ''' order.
    ''' </summary>
    Private Sub MergeTreeInspections(sSourceData As String, sTargetAssetJFL As String, sTargetInspectionJFL As String)
        Dim slines() As String = System.IO.File.ReadAllLines(sSourceData)
        Dim swAssets As New StreamWriter(sTargetAssetJFL)
        Dim swInspections As New StreamWriter(sTargetInspectionJFL)

        For Each sline In slines
            Dim sClass = pelritoUtils.ExtractJSONfield("_CLASS", sline)
            Dim sTreeNum = pelritoUtils.ExtractJSONfield("TreeNum", sline)
            Dim sTreeSpecies = pelritoUtils.ExtractJSONfield("TreeSpecies", sline)
            Dim sStemCnt = pelritoUtils.ExtractJSONfield("StemCnt", sline)

            If sClass = "Tree" Then
                If sTreeNum <> "" And sTreeSpecies <> "" And sStemCnt <> "" Then
                    Dim sError As String = ""
                    Dim sSecondaryLine As String = FindSecondaryRow(sTreeNum, slines, sError)
                    ' The error is shown, but the tree is still written using whatever line
                    ' FindSecondaryRow returned.
                    If sError <> "" Then pelritoUtils.ShowError(sError)
                    Dim sAssetLine As String = BuildAssetLine(sline, sSecondaryLine)
                    Dim sInspectionLine As String = BuildInspectionLine(sline, sSecondaryLine)

                    swAssets.WriteLine(sAssetLine)
                    swInspections.WriteLine(sInspectionLine)
                End If
            End If
            ' Lines with no _CLASS that contain "Name" are copied unchanged to both outputs.
            If sClass = "" And sline.Contains("Name") Then
                swAssets.WriteLine(sline)
                swInspections.WriteLine(sline)
            End If

        Next
        swAssets.Close()
        swInspections.Close()
        MessageBox.Show("done")
    End Sub

    ''' <summary>
    ''' Only an empty source path stops the run, and a cancelled InputBox returns an empty string.
    ''' </summary>
    Private Sub LinkLabel70_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel70.LinkClicked
        Dim sSourceDataJFL = InputBox("Enter Source  JFL", , "C:\rubbish\Leafline\Merge\Trees.JFL")
        Dim sTargetAssetsJFL = InputBox("Enter Source  JFL", , "C:\rubbish\Leafline\Merge\TreeAsset.JFL")
        Dim sTargetInspectionsJFL = InputBox("Enter Source  JFL", , "C:\rubbish\Leafline\Merge\TreeInspection.JFL")
        If sSourceDataJFL = "" Then Exit Sub
        MergeTreeInspections(sSourceDataJFL, sTargetAssetsJFL, sTargetInspectionsJFL)
    End Sub

    ''' <summary>
    ''' Only polygons with an area of 15 or less collapse to their centre, written to one decimal
    ''' place. A polygon of area 12 becomes a POINT, while a polygon of area 20, or any geometry
    ''' that is not a polygon, comes back unchanged.
    ''' </summary>
    Private Function SimplifyTreeGeom(sGEOM As String) As String
        If sGEOM.StartsWith("POLYGON") = False Then Return sGEOM
        Dim dArea As Double = pelritoMaths.CalcTotalAreaFromWkt(sGEOM)
        If dArea > 15 Then Return sGEOM
        Dim ptLst As New List(Of pelritoMaths.dPT3d)
        pelritoMaths.WKTtoPTS(sGEOM, ptLst)
        Dim pt As pelritoMaths.dPT3d = pelritoMaths.PolyCentre(ptLst)
        Return "POINT(" & pt.X.ToString("0.0") & " " & pt.Y.ToString("0.0") & ")"
    End Function
    ''' <summary>
    ''' Returns the index of the first stored line whose simplified geometry equals the given text,
    ''' or -1 if none does. The test is exact string equality, so points collapsed from polygons
    ''' match only when both coordinates round to the same tenth.
    ''' </summary>
    Private Function FindMatchingGeom(sFindGeom As String, sNewLines As List(Of String))
        Dim iPtr As Integer = 0
        For Each sline In sNewLines
            Dim sGEOM = pelritoUtils.ExtractJSONfield("_GEOM", sline)
            sGEOM = SimplifyTreeGeom(sGEOM)
            If sGEOM = sFindGeom Then Return iPtr
            iPtr += 1
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Builds the asset record with fixed renames, such as common_nam to commonName and crown_spre
    ''' to spread. _FOID gains "-Asset", and inspecti_1 keeps its own name because the caller
    ''' compares it between duplicates.
    ''' </summary>
    Private Function CondenseToAssset(sline As String) As String
        Dim sNewLine As String = "{"
        sNewLine &= pelritoUtils.mkJSONpair("_FOID", pelritoUtils.ExtractJSONfield("_FOID", sline) & "-Asset") & ","
        sNewLine &= pelritoUtils.mkJSONpair("_CLASS", pelritoUtils.ExtractJSONfield("_CLASS", sline)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("_GEOM", pelritoUtils.ExtractJSONfield("_GEOM", sline)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("mi_prinx", pelritoUtils.ExtractJSONfield("mi_prinx", sline)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("location", pelritoUtils.ExtractJSONfield("location", sline)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("town", pelritoUtils.ExtractJSONfield("town", sline)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("tag_no", pelritoUtils.ExtractJSONfield("tag_no", sline)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("commonName", pelritoUtils.ExtractJSONfield("common_nam", sline)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("botName", pelritoUtils.ExtractJSONfield("botanical_", sline)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("height", pelritoUtils.ExtractJSONfield("height_met", sline)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("spread", pelritoUtils.ExtractJSONfield("crown_spre", sline)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("dbh", pelritoUtils.ExtractJSONfield("dbh", sline)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("age", pelritoUtils.ExtractJSONfield("age", sline)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("inspCycle", pelritoUtils.ExtractJSONfield("inspection", sline)) & ","
        sNewLine &= pelritoUtils.mkJSONpair("inspecti_1", pelritoUtils.ExtractJSONfield("inspecti_1", sline))
        sNewLine &= "},"
        Return sNewLine
    End Function
    ''' <summary>
    ''' Lines without geometry are dropped. Each remaining line is simplified, classed Tree for a
    ''' point or TreeGroup otherwise, and then condensed. When a kept line already has the same
    ''' geometry, the one with the larger inspecti_1 stays, so 5 replaces 3, while equal values keep
    ''' the older line.
    ''' </summary>
    Private Sub ExtractAssetsFromTreeInspections(sSourceData As String, sTargetAssetJFL As String)
        Dim slines() As String = System.IO.File.ReadAllLines(sSourceData)
        Dim newlines As New List(Of String)
        Dim i As Integer = 0
        For Each sline In slines
            Dim sGEOM = pelritoUtils.ExtractJSONfield("_GEOM", sline)
            If sGEOM <> "" Then
                Dim sSimpleGEOM = SimplifyTreeGeom(sGEOM)
                sline = pelritoUtils.UpdateJSONField("_GEOM", sSimpleGEOM, sline)
                If sSimpleGEOM.StartsWith("POINT") Then sline = pelritoUtils.UpdateJSONField("_CLASS", "Tree", sline)
                If sSimpleGEOM.StartsWith("POINT") = False Then sline = pelritoUtils.UpdateJSONField("_CLASS", "TreeGroup", sline)
                sline = CondenseToAssset(sline)
                Dim iPtr As Integer = FindMatchingGeom(sSimpleGEOM, newlines)
                If iPtr = -1 Then
                    newlines.Add(sline)
                Else
                    Dim sOldLine As String = newlines.Item(iPtr)
                    Dim sOldinspecti_1 = pelritoUtils.ExtractJSONfield("inspecti_1", sOldLine)
                    Dim sNewinspecti_1 = pelritoUtils.ExtractJSONfield("inspecti_1", sline)
                    If pelritoUtils.ToInt(sNewinspecti_1) > pelritoUtils.ToInt(sOldinspecti_1) Then
                        ' The replacement is appended instead of put back at iPtr, so the output
                        ' order follows when each geometry's current record was chosen.
                        newlines.RemoveAt(iPtr)
                        newlines.Add(sline)
                    End If
                End If
            End If
            i += 1
            ' The running count is shown as progress in this handler's own link text and in the
            ' debug output.
            LinkLabel71.Text = i
            Debug.Print(i.ToString)

        Next
        ' Nothing is written until every line has been processed.
        System.IO.File.WriteAllLines(sTargetAssetJFL, newlines.ToArray)
        MessageBox.Show("done")
    End Sub
    Private Sub LinkLabel71_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel71.LinkClicked
        Dim sTreeInspectsJFL = InputBox("Enter Source  JFL", , "C:\Rubbish\Northvale\JFL report-638156772889826375.JFL")
        Dim sTargetAssetsJFL = InputBox("Enter Source  JFL", , "C:\rubbish\Northvale\TreeAsset.JFL")
        If sTreeInspectsJFL = "" Then Exit Sub
        ExtractAssetsFromTreeInspections(sTreeInspectsJFL, sTargetAssetsJFL)
    End Sub
    ''' <summary>
    ''' Adds the point only if no listed point lies within the radius in plan (X and Y), so the
    ''' first point seen in a cluster wins. With radius 500, points at X 0, 300 and 600 keep 0 and
    ''' 600: 300 is too close to 0, and 600 is exactly 600 from 0.
    ''' </summary>
    Private Sub AddToSiteList(r As List(Of pelritoMaths.dPT3d), dPt As pelritoMaths.dPT3d, dRadius As Double)
        For Each pt In r
            If pelritoMaths.GetDist(dPt.X, dPt.Y, pt.X, pt.Y) < dRadius Then
                Exit Sub
            End If
        Next
        r.Add(dPt)
    End Sub
    ''' <summary>
    ''' Distance is measured in plan only and must be strictly below the radius to count.
    ''' </summary>
    Private Function isCloseToSite(r As List(Of pelritoMaths.dPT3d), dPt As pelritoMaths.dPT3d, dRadius As Double) As Boolean
        For Each pt In r
            If pelritoMaths.GetDist(dPt.X, dPt.Y, pt.X, pt.Y) < dRadius Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Only POINT geometries become sites, thinned with a fixed 500 whatever radius the later
    ''' filter uses.
    ''' </summary>
    Private Function ExtractSitePoints(sAllSiteLines As String()) As List(Of pelritoMaths.dPT3d)
        Dim r As New List(Of pelritoMaths.dPT3d)
        For Each sline In sAllSiteLines
            Dim sGeom = pelritoUtils.ExtractJSONfield("_GEOM", sline)
            If sGeom.StartsWith("POINT") Then
                Dim pt As New pelritoMaths.dPT3d(sGeom)
                AddToSiteList(r, pt, 500)
            End If
        Next
        Return r
    End Function
    ''' <summary>
    ''' Writes a new job header, then streams the source and copies each line whose geometry lies
    ''' within dRadius of some site point. iFileCnt counts every line read, including lines with no
    ''' geometry, so the message shows kept lines over lines read.
    ''' </summary>
    Private Sub dofilterJFLOnSites(sCompany As String, sSourceJFL As String, sSitesJFL As String, sNewJFL As String, dRadius As Double)
        Dim slines() As String = System.IO.File.ReadAllLines(sSitesJFL)
        Dim pLst As List(Of pelritoMaths.dPT3d) = ExtractSitePoints(slines)

        Dim srJFLtoRead = New StreamReader(sSourceJFL)
        Dim swJFLtoWRite = New StreamWriter(sNewJFL)
        Dim sHeader = frmMaster.mkJobHeader("FilteredImport", "System", sCompany)
        swJFLtoWRite.WriteLine(sHeader)
        Dim iFileCnt As Integer
        Dim iTargetCnt As Integer
        While Not srJFLtoRead.EndOfStream
            Dim sLine = srJFLtoRead.ReadLine
            Dim sGEOM = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
            If sGEOM <> "" Then
                Dim pt As New pelritoMaths.dPT3d(sGEOM)
                If isCloseToSite(pLst, pt, dRadius) Then
                    swJFLtoWRite.WriteLine(sLine)
                    iTargetCnt += 1
                End If
            End If
            iFileCnt += 1
        End While
        srJFLtoRead.Close()
        swJFLtoWRite.Close()
        MessageBox.Show(iTargetCnt & "/" & iFileCnt & " Assets to load")
    End Sub
    ''' <summary>
    ''' Appends strFile1 to fileOutPath in chunks, with FileMode.Append creating the output if it is
    ''' absent. On any exception it closes whichever streams were opened and returns False instead
    ''' of throwing.
    ''' </summary>
    Public Function JoinFiles(strFile1 As String, fileOutPath As String) As Boolean
        Dim FILE_READ_SIZE As Integer = 4096
        ' VB array bounds are inclusive, so the buffer holds FILE_READ_SIZE + 1 bytes, and each
        ' read asks for that many.
        Dim bytBuff(FILE_READ_SIZE) As Byte
        Dim fInFile1, fOutFile As System.IO.FileStream
        Dim intBytesRead As Integer
        Dim intLengthBytesLeft As Integer = 0

        Try
            fOutFile = New System.IO.FileStream(fileOutPath, System.IO.FileMode.Append)

            fInFile1 = New System.IO.FileStream(strFile1, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            intLengthBytesLeft = fInFile1.Length

            While intLengthBytesLeft > 0
                intBytesRead = fInFile1.Read(bytBuff, 0, bytBuff.Length)

                If intBytesRead = 0 Then Exit While 'insufficient data in file

                fOutFile.Write(bytBuff, 0, intBytesRead)
                intLengthBytesLeft -= intBytesRead
            End While

            fInFile1.Close()

            fOutFile.Close()
            Return True
        Catch exp As Exception
            If fInFile1 IsNot Nothing Then fInFile1.Close()
            If fOutFile IsNot Nothing Then fOutFile.Close()
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Deletes the target before appending, so the result holds only the .JFL files now in the
    ''' folder, in the order Directory.GetFiles returns them. A file that fails to join is reported
    ''' and then skipped.
    ''' </summary>
    Private Sub GenerateCompleteAssetJFL(sAssetSourceFolder As String, sJFL As String)
        Dim smifFiles() As String = Directory.GetFiles(sAssetSourceFolder, "*.mid")
        For Each sFile In smifFiles
            Dim oNewJFL As New JFLtoASCII
            Dim sJFLout = Path.ChangeExtension(sFile, ".JFL")
        Next
        Dim sJFLfiles() As String = Directory.GetFiles(sAssetSourceFolder, "*.JFL")
        pelritoUtils.DeleteFile(sJFL)
        For Each sJf In sJFLfiles
            If Not JoinFiles(sJf, sJFL) Then MessageBox.Show("Could not join " & sJf)

        Next

    End Sub
    ''' <summary>
    ''' The folder step runs only when a folder path is given. The filter then reads the assets file
    ''' and keeps assets within 1000 of a site.
    ''' </summary>
    Private Sub LinkLabel72_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel72.LinkClicked
        Dim sAssetsJFL = InputBox("Enter Source  JFL", , "C:\Rubbish\brookfield utility\BrookfieldAssets.JFL")
        Dim sSitesJFL = InputBox("Enter Source  JFL", , "C:\Rubbish\brookfield utility\Sites.JFL")
        Dim sNewJFL = InputBox("Enter Source  JFL", , "C:\Rubbish\brookfield utility\BrookfieldAssetLoad.JFL")
        Dim sCompany = InputBox("Company", , "BrookfieldUtilityCo")
        Dim sSourceMidMif = InputBox("Enter Source Asset MidMifFolder", , "C:\Rubbish\brookfield utility\Brookfield Utility Data")
        If sSourceMidMif <> "" Then GenerateCompleteAssetJFL(sSourceMidMif, sAssetsJFL)
        dofilterJFLOnSites(sCompany, sAssetsJFL, sSitesJFL, sNewJFL, 1000)
    End Sub
End Class
