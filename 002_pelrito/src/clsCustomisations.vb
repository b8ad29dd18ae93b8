Imports System.IO

Namespace Portal

  ''' <summary>
  ''' Per-customer rewrites of a job (JFL) before it is imported or exported, plus the portal's map style
  ''' entry of a form and line simplification.
  ''' </summary>
  Public Class clsCustomisations

#Region "Import: temporary JFL -> final JFL for one company"
    ''' <summary>
    ''' Writes the final JFL: one job header (the first header line of the temporary file, or a new one named
    ''' after the final file) carrying the company, then every record, each passed through fnRecord.
    ''' </summary>
    Private Sub RewriteJob(sTempJFL As String, sFinalJFL As String, sCompany As String, Optional fnRecord As Func(Of String, String) = Nothing)
      Dim sHeader As String = pelritoUtils.GetJobHeaderLine(sTempJFL)
      Dim lOut As List(Of String) = JFLtoASCII.ReadRecords(sTempJFL).Select(Function(s) If(fnRecord Is Nothing, s, fnRecord(s))).ToList
      If sHeader = "" Then
        sHeader = ExportHelper.mkJobHeader(Path.GetFileNameWithoutExtension(sFinalJFL), "", sCompany)
      Else
        sHeader = pelritoUtils.ReplaceJSONfield("Company", sCompany, sHeader)
      End If
      lOut.Insert(0, sHeader)
      File.WriteAllLines(sFinalJFL, lOut)
    End Sub

    ''' <summary>Gives the job one header, for the company, and keeps every record.</summary>
    Public Sub ResetHeader(sTempJFL As String, sFinalJFL As String, sCompany As String)
      RewriteJob(sTempJFL, sFinalJFL, sCompany)
    End Sub

    ''' <summary>ZENDATRA uploads: the job is re-headed for the company.</summary>
    Public Sub ProcessZENDATRAJob(sTempJFL As String, sFinalJFL As String, sCompany As String)
      RewriteJob(sTempJFL, sFinalJFL, sCompany)
    End Sub

    ''' <summary>GalraNo / KORECGROUP uploads: the job is re-headed for the company.</summary>
    Public Sub ProcessGalraNoJob(sTempJFL As String, sFinalJFL As String, sCompany As String)
      RewriteJob(sTempJFL, sFinalJFL, sCompany)
    End Sub

    ''' <summary>Future Networks raw job to a job for the company (FNS).</summary>
    Public Sub ProcessFNSJob(sSourceJFL As String, sFinalJFL As String, sCompany As String)
      RewriteJob(sSourceJFL, sFinalJFL, sCompany)
    End Sub

    ''' <summary>HE machine-learning defect loads: the job is re-headed for the company.</summary>
    Public Sub AnalysisMLDefects(sTempJFL As String, sFinalJFL As String, sCompany As String)
      RewriteJob(sTempJFL, sFinalJFL, sCompany)
    End Sub

    ''' <summary>HE tile loads: the job is re-headed for the company.</summary>
    Public Sub AnalysisTiles(sTempJFL As String, sFinalJFL As String, sCompany As String)
      RewriteJob(sTempJFL, sFinalJFL, sCompany)
    End Sub

    ''' <summary>
    ''' GPR surveys: each record gets a Depth field from the heights of its 3D geometry (a point's Z, the
    ''' mean Z of a line or area's vertices).
    ''' </summary>
    Public Sub ExtractDepthsFrom3dGeom(sTempJFL As String, sFinalJFL As String, sCompany As String)
      RewriteJob(sTempJFL, sFinalJFL, sCompany,
        Function(sLine)
          Dim pts As New List(Of pelritoMaths.dPT3d)
          pelritoMaths.WKTtoPTS(pelritoUtils.ExtractJSONfield("_GEOM", sLine), pts)
          If pts.Count = 0 Then Return sLine
          Return pelritoUtils.ReplaceJSONfield("Depth", pts.Average(Function(p) p.Z).ToString("0.000"), sLine)
        End Function)
    End Sub
#End Region

#Region "Export preparation (the JFL is rewritten in place)"
    ''' <summary>For a DXF: records without a real geometry (none, or the POINT(0 0) placeholder) are left out.</summary>
    Public Sub PrepareDefectsForExport(sJFL As String)
      Dim lKeep As New List(Of String)
      For Each sLine As String In File.ReadAllLines(sJFL)
        Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
        If pelritoUtils.ExtractJSONfield("_CLASS", sLine) = "" OrElse (sGeom <> "" AndAlso sGeom.Replace(" ", "") <> "POINT(00)") Then lKeep.Add(sLine)
      Next
      File.WriteAllLines(sJFL, lKeep)
    End Sub

    ''' <summary>
    ''' Each record gets every field of its class's form (the company's Forms\&lt;class&gt;.JSN), empty where
    ''' it has none, so every record of a class carries the same columns into the report.
    ''' </summary>
    Public Sub PrepareMLDefectsForExport(sCompany As String, sJFL As String)
      Dim dForms As New Dictionary(Of String, List(Of String))
      Dim lLines As List(Of String) = File.ReadAllLines(sJFL).ToList
      For i As Integer = 0 To lLines.Count - 1
        Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", lLines(i))
        If sClass = "" Then Continue For
        If Not dForms.ContainsKey(sClass) Then
          Dim sForm As String = pelritoUtils.GetMyMasterConsoleRootFolder(sCompany) & "\Forms\" & sClass & ".JSN"
          dForms(sClass) = If(File.Exists(sForm), File.ReadAllLines(sForm).Select(Function(s) pelritoUtils.ExtractJSONfield("FieldName", s)).Where(Function(s) s <> "").ToList, New List(Of String))
        End If
        Dim lHave As List(Of String) = pelritoUtils.ExtractJSONFieldNames(lLines(i))
        For Each sField As String In dForms(sClass)
          If Not lHave.Contains(sField, StringComparer.OrdinalIgnoreCase) Then lLines(i) = pelritoUtils.ReplaceJSONfield(sField, "", lLines(i))
        Next
      Next
      File.WriteAllLines(sJFL, lLines)
    End Sub
#End Region

    ''' <summary>
    ''' Each record of the old JFL gets the USPN of the nearest feature of the network JFL (its USPN field, or
    ''' its _FOID when it has none). Written to the final JFL with the old file's header; records that find no
    ''' network feature are written too when bKeepUnmatched.
    ''' </summary>
    Public Sub MatchToUSPN(sOldJFL As String, sNetworkJFL As String, sFinalJFL As String, bKeepUnmatched As Boolean)
      Dim lNet As New List(Of KeyValuePair(Of String, List(Of pelritoMaths.dPT3d)))
      For Each sNet As String In File.ReadAllLines(sNetworkJFL)
        Dim pts As New List(Of pelritoMaths.dPT3d)
        pelritoMaths.WKTtoPTS(pelritoUtils.ExtractJSONfield("_GEOM", sNet), pts)
        If pts.Count = 0 Then Continue For
        Dim sUSPN As String = pelritoUtils.ExtractJSONfield("USPN", sNet)
        If sUSPN = "" Then sUSPN = pelritoUtils.ExtractJSONfield("_FOID", sNet)
        lNet.Add(New KeyValuePair(Of String, List(Of pelritoMaths.dPT3d))(sUSPN, pts))
      Next
      Dim lOut As New List(Of String)
      For Each sLine As String In File.ReadAllLines(sOldJFL)
        Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
        If pelritoUtils.ExtractJSONfield("_CLASS", sLine) = "" Then lOut.Add(sLine) : Continue For
        Dim sBest As String = ""
        If sGeom <> "" Then
          Dim pt As New pelritoMaths.dPT3d(sGeom)
          Dim dBest As Double = Double.MaxValue
          For Each nf In lNet
            Dim d As Double = DistanceTo(pt, nf.Value)
            If d < dBest Then dBest = d : sBest = nf.Key
          Next
        End If
        If sBest <> "" Then
          lOut.Add(pelritoUtils.ReplaceJSONfield("USPN", sBest, sLine))
        ElseIf bKeepUnmatched Then
          lOut.Add(sLine)
        End If
      Next
      File.WriteAllLines(sFinalJFL, lOut)
    End Sub

    ''' <summary>Distance from pt to a point or to the nearest part of a line.</summary>
    Private Function DistanceTo(pt As pelritoMaths.dPT3d, pts As List(Of pelritoMaths.dPT3d)) As Double
      If pts.Count = 1 Then Return pelritoMaths.GetDist(pt.X, pt.Y, pts(0).X, pts(0).Y)
      Dim dBest As Double = Double.MaxValue
      For i As Integer = 1 To pts.Count - 1
        Dim dCh As Double = 0, dOff As Double = 0
        pelritoMaths.CalcChainageBetween2points(pt, pts(i - 1), pts(i), dCh, dOff)
        Dim dLen As Double = pelritoMaths.GetDist(pts(i - 1).X, pts(i - 1).Y, pts(i).X, pts(i).Y)
        Dim d As Double = If(dCh <= 0, pelritoMaths.GetDist(pt.X, pt.Y, pts(i - 1).X, pts(i - 1).Y),
                            If(dCh > dLen, pelritoMaths.GetDist(pt.X, pt.Y, pts(i).X, pts(i).Y), Math.Abs(dOff)))
        dBest = Math.Min(dBest, d)
      Next
      Return dBest
    End Function

    ''' <summary>
    ''' The portal's map style (CartoCSS) of a form: &lt;target&gt;\&lt;form&gt;.CSS from the form header's
    ''' FeatureType (Point, Linear, otherwise an area) and FeatureStyling ("colour,size"). An existing file is
    ''' replaced unless bKeepExisting.
    ''' </summary>
    Public Sub CreateCSSEntry(sJSN As String, sTargetFolder As String, bKeepExisting As Boolean)
      Dim sForm As String = Path.GetFileNameWithoutExtension(sJSN)
      Dim sCSS As String = sTargetFolder & "\" & sForm & ".CSS"
      If bKeepExisting AndAlso File.Exists(sCSS) Then Exit Sub
      Dim sHeader As String = File.ReadLines(sJSN).FirstOrDefault
      Dim sType As String = pelritoUtils.ExtractJSONfield("FeatureType", sHeader)
      Dim sStyling As String = pelritoUtils.ExtractJSONfield("FeatureStyling", sHeader)
      Dim sColour As String = pelritoUtils.getCSVField(0, sStyling, ",").Trim
      Dim sSize As String = pelritoUtils.getCSVField(1, sStyling, ",").Trim
      If sColour = "" Then sColour = "Black"
      If sSize = "" Then sSize = "1"
      Dim sRule As String
      Select Case sType.ToLower
        Case "point" : sRule = "marker-fill: " & sColour & "; marker-width: " & sSize & ";"
        Case "linear", "line" : sRule = "line-color: " & sColour & "; line-width: " & sSize & ";"
        Case Else : sRule = "polygon-fill: " & sColour & "; line-color: " & sColour & "; line-width: " & sSize & ";"
      End Select
      Directory.CreateDirectory(sTargetFolder)
      File.WriteAllText(sCSS, "#" & sForm.Replace(" ", "_") & " { " & sRule & " }" & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Douglas-Peucker simplification: vertices closer than dTolerance to the line kept around them are
    ''' dropped; the ends are always kept. A closed ring keeps at least three vertices.
    ''' </summary>
    Public Function SimplifyGeom(pts As List(Of pelritoMaths.dPT3d), dTolerance As Double, bClosed As Boolean) As List(Of pelritoMaths.dPT3d)
      If pts.Count < 3 Then Return New List(Of pelritoMaths.dPT3d)(pts)
      Dim bKeep(pts.Count - 1) As Boolean
      bKeep(0) = True : bKeep(pts.Count - 1) = True
      Simplify(pts, 0, pts.Count - 1, dTolerance, bKeep)
      Dim lRet As List(Of pelritoMaths.dPT3d) = pts.Where(Function(p, i) bKeep(i)).ToList
      If bClosed AndAlso lRet.Count < 3 Then Return New List(Of pelritoMaths.dPT3d)(pts)
      Return lRet
    End Function

    Private Sub Simplify(pts As List(Of pelritoMaths.dPT3d), iFirst As Integer, iLast As Integer, dTol As Double, bKeep() As Boolean)
      Dim dMax As Double = -1, iMax As Integer = -1
      Dim seg As New List(Of pelritoMaths.dPT3d) From {pts(iFirst), pts(iLast)}
      For i As Integer = iFirst + 1 To iLast - 1
        Dim d As Double = DistanceTo(pts(i), seg)
        If d > dMax Then dMax = d : iMax = i
      Next
      If iMax < 0 OrElse dMax <= dTol Then Exit Sub
      bKeep(iMax) = True
      Simplify(pts, iFirst, iMax, dTol, bKeep)
      Simplify(pts, iMax, iLast, dTol, bKeep)
    End Sub

  End Class

End Namespace
