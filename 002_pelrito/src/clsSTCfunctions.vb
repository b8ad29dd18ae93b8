' Merges related records in a file of one JSON object per line and writes the result to a temp
' file, which CombineRelations returns. For modes 101 and 4, ConsumeAsSTC finds each manhole
' record's pipe records, gives each pipe a letter, appends the pipe's fields to the manhole line
' and draws a PNG sketch. The other modes look up child and parent forms and join fields in the
' form definition files, then append matching records and a "JobCard" line. ConsumeChild does the
' splicing for both paths. A sketch must be built in order: MkStartMHSketch, addMHSketchPipe for
' each pipe, AddMHSketchMH, then EndMHSketch, which saves and disposes the bitmap.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Drawing
Imports Spire.Xls
Imports Spire.Xls.Core

Public Class clsSTCfunctions

    ''' <summary>
    ''' A pipe whose value for this key starts with "Y" is taken as the primary outgoing pipe of its
    ''' manhole.
    ''' </summary>
    Dim _sPRIMARYfield As String = "Primary"
    ''' <summary>
    ''' Key that holds a manhole's number; when it is empty or missing, the key in the next field is
    ''' read instead.
    ''' </summary>
    Dim _sMHNUMfield As String = "RPSSRID"
    Dim _sMHNUMfield2 As String = "STC25ID"

    ''' <summary>
    ''' A pipe whose value for this key equals a manhole number is treated as leaving that manhole;
    ''' the down key is used only for matching pipes to manholes.
    ''' </summary>
    Dim _sUPREFfield As String = "UpRef"
    Dim _sDOWNREFfield As String = "DnRef"

    ''' <summary>
    ''' Returns the comma-separated ChildFeatures entries from the form's definition file, or an
    ''' empty list when the file or field is missing; the entries are not trimmed.
    ''' </summary>
    Private Function GetFormChildrenList(ByVal sForm As String) As List(Of String)
        Dim oResults As New List(Of String)


        'Does this form have children
        Dim sPath As String = GetFormFilePath(sForm)
        If File.Exists(sPath) = False Then Return oResults
        Dim sJson As String = ReadCompleteFile(sPath)

        Dim sField As String = ExtractJSONfield("ChildFeatures", sJson)

        If sField = "" Then Return oResults
        oResults = sField.Split(",").ToList


        Return oResults
    End Function

    ''' <summary>
    ''' Treats every .JSN definition file whose ChildFeatures text contains the child name as a
    ''' parent; this is a substring test on the whole list text, so "Pipe" also matches an entry
    ''' "PipeJoint".
    ''' </summary>
    Private Function GetFormParentList(ByVal sChildForm As String) As List(Of String)
        Dim oResults As New List(Of String)
        Dim sJSNFiles() As String = Directory.GetFiles(GetMyDaldarixFormsFolder, "*.JSN")

        For Each sPath As String In sJSNFiles

            Dim sJson As String = ReadCompleteFile(sPath)
            Dim sField As String = ExtractJSONfield("ChildFeatures", sJson)
            If sField.Contains(sChildForm) Then
                oResults.Add(Path.GetFileNameWithoutExtension(sPath))
            End If

        Next

        Return oResults
    End Function

    ''' <summary>
    ''' Reads the child form's definition one line per field. A field whose "default" ends in .TXT
    ''' names a form, e.g. "Manhole.txt" becomes "MANHOLE" and matches parent "manhole" in any case;
    ''' that field's FieldName holds the parent's _FOID.
    ''' </summary>
    Private Function GetFormJoinField(ByVal sChildClass As String, ByVal sParentClass As String) As String
        Dim sPath As String = GetFormFilePath(sChildClass)
        sParentClass = sParentClass.ToUpper

        If File.Exists(sPath) = False Then Return ""
        Dim lsLines() As String = File.ReadAllLines(sPath)
        For Each sline As String In lsLines
            Dim sDefaultField As String = ExtractJSONfield("default", sline).ToUpper
            Dim sForm As String
            If sDefaultField.Contains(".TXT") = False Then Continue For
            sForm = sDefaultField.Replace(".TXT", "")
            ' A LASTPARENTID.TXT default matches any parent, so if it appears before the parent's
            ' own field, it wins.
            If sForm = sParentClass Or sDefaultField = "LASTPARENTID.TXT" Then
                Return ExtractJSONfield("FieldName", sline)
            End If

        Next
        Return ""

    End Function

    ''' <summary>
    ''' Same scan as GetFormJoinField but without the LASTPARENTID.TXT fallback, so only a default
    ''' naming the parent form itself matches.
    ''' </summary>
    Private Function FindParentIDFieldName(ByVal sChildClass As String, ByVal sParentClass As String) As String
        Dim sPath As String = GetFormFilePath(sChildClass)
        sParentClass = sParentClass.ToUpper

        If File.Exists(sPath) = False Then Return ""
        Dim lsLines() As String = File.ReadAllLines(sPath)
        For Each sline As String In lsLines
            Dim sDefaultField As String = ExtractJSONfield("default", sline).ToUpper
            Dim sForm As String
            If sDefaultField.Contains(".TXT") = False Then Continue For
            sForm = sDefaultField.Replace(".TXT", "")
            If sForm = sParentClass Then
                Return ExtractJSONfield("FieldName", sline)
            End If

        Next
        Return ""

    End Function

    ''' <summary>
    ''' Subtracts dRotAng from dBrg in radians and wraps the result back into the 0 to 2π range.
    ''' Above π, it adds the complement instead: brg 1.0, rot 4.0 gives 1.0 + 2.283 = 3.283, the
    ''' same as 1.0 − 4.0 + 2π. Below π it subtracts directly: brg 0.5, rot 1.0 gives −0.5 + 2π ≈
    ''' 5.783.
    ''' </summary>
    Private Function RotateBrg(ByVal dBrg As Double, ByVal dRotAng As Double) As Double

        If dRotAng > Math.PI Then
            Dim dANewRot As Double = (2 * Math.PI) - dRotAng
            dBrg = dBrg + dANewRot
            If dBrg > 2 * Math.PI Then
                dBrg = dBrg - (2 * Math.PI)
            End If
        Else
            dBrg = dBrg - dRotAng
            If dBrg < 0 Then
                dBrg = dBrg + (2 * Math.PI)
            End If
        End If

        Return dBrg

    End Function

    ''' <summary>
    ''' Every "}," is removed from the parent and every "{" from the child, and the two are joined
    ''' with a comma, so the child's own closing text ends the combined line. The tag is inserted
    ''' before every :" in the child, so a prefix "Pipe" and a suffix "A" give the tag ".Pipe-A".
    ''' With both empty, the child's keys are left as they are.
    ''' </summary>
    Private Function ConsumeChild(ByVal sParentLine As String, ByVal sChildLine As String, ByVal sPrefix As String, ByVal sSuffix As String)

        Dim sResults As String = sParentLine.Replace("},", "")

        sChildLine = sChildLine.Replace("{", "")

        Dim sKeyTag As String = ""

        If sPrefix <> "" Then
            sKeyTag = sKeyTag & "." & sPrefix
        End If

        If sSuffix <> "" Then
            sKeyTag = sKeyTag & "-" & sSuffix
        End If

        sChildLine = sChildLine.Replace(":""", sKeyTag & ":""")

        sResults = sResults & "," & sChildLine

        Return sResults

    End Function

    ''' <summary>
    ''' Ranks the target pipe among the manhole's other incoming pipes. Each bearing is taken from a
    ''' pipe's last point to its first. The primary pipe's bearing is then subtracted from it, so
    ''' that direction becomes zero. The result is how many other pipes have a smaller rotated
    ''' bearing than the target.
    ''' </summary>
    Private Function CalcDownStreamNumber(ByVal sMHNum As String, ByVal sPipeToFindFOID As String, ByVal sAllPipes As List(Of String), ByVal sPrimaryPipeGEOM As String) As Integer
        Dim dBearingPipeFoID As Double = 0.0
        Dim dPrimaryBrg As Double = 0.0

        ' With no primary geometry the rotation is zero, so the bearings are compared as they are.
        If sPrimaryPipeGEOM <> "" Then
            Dim oPoints As New List(Of dPT3d)
            WKTtoPTS(sPrimaryPipeGEOM, oPoints)
            dPrimaryBrg = GetBearing(oPoints.First.X, oPoints.First.Y, oPoints.Last.X, oPoints.Last.Y)
        End If

        For Each sPipeLine As String In sAllPipes
            Dim sPipeIDcheck As String = ExtractJSONfield("_FOID", sPipeLine)
            ' If more than one line carries the target _FOID, the bearing of the last one is kept.
            If sPipeIDcheck = sPipeToFindFOID Then
                Dim sPipeGeom As String = ExtractJSONfield("_GEOM", sPipeLine)
                Dim oPoints As New List(Of dPT3d)
                WKTtoPTS(sPipeGeom, oPoints)
                dBearingPipeFoID = GetBearing(oPoints.Last.X, oPoints.Last.Y, oPoints.First.X, oPoints.First.Y)
                dBearingPipeFoID = RotateBrg(dBearingPipeFoID, dPrimaryBrg)
            End If


        Next

        'Consider Pipes
        Dim lCnt As Integer = 0
        For Each sPipeLine As String In sAllPipes
            Dim sPipeMHNum As String = ExtractJSONfield(_sUPREFfield, sPipeLine)
            ' Pipes leaving this manhole are left out of the count; they get "Y" or "X" elsewhere.
            If sPipeMHNum = sMHNum Then
                Continue For
            End If
            Dim sPipeIDcheck As String = ExtractJSONfield("_FOID", sPipeLine)
            If sPipeIDcheck = sPipeToFindFOID Then
                Continue For
            End If

            Dim sPipeGeom As String = ExtractJSONfield("_GEOM", sPipeLine)
            Dim oPoints As New List(Of dPT3d)
            WKTtoPTS(sPipeGeom, oPoints)

            Dim dBearingPipe As Double = GetBearing(oPoints.Last.X, oPoints.Last.Y, oPoints.First.X, oPoints.First.Y)

            dBearingPipe = RotateBrg(dBearingPipe, dPrimaryBrg)

            If dBearingPipe < dBearingPipeFoID Then
                lCnt += 1
            End If

        Next

        Return lCnt

    End Function

    ''' <summary>
    ''' Among the pipes whose up reference is this manhole, the first one flagged Primary "Y…" wins.
    ''' Otherwise the first such pipe is used. When there are none, the result is False and both
    ''' ByRef outputs keep the values they came in with.
    ''' </summary>
    Private Function FindPrimaryOutgoingPipe(ByVal sMHnum As String, ByVal sAllPipes As List(Of String), ByRef sPrimaryPipeFOID As String, ByRef sPrimaryPipeGEOM As String) As Boolean
        Dim sBackUpPipe As String = ""
        For Each sPipeLine As String In sAllPipes
            Dim sPipeMHNum As String = ExtractJSONfield(_sUPREFfield, sPipeLine)
            If sPipeMHNum = sMHnum Then
                Dim sPrimary As String = ExtractJSONfield(_sPRIMARYfield, sPipeLine)
                If sPrimary.StartsWith("Y") Then
                    sPrimaryPipeFOID = ExtractJSONfield("_FOID", sPipeLine)
                    sPrimaryPipeGEOM = ExtractJSONfield("_GEOM", sPipeLine)
                    Return True
                End If
                If sBackUpPipe = "" Then sBackUpPipe = sPipeLine

            End If

        Next

        If sBackUpPipe = "" Then Return False

        sPrimaryPipeFOID = ExtractJSONfield("_FOID", sBackUpPipe)
        sPrimaryPipeGEOM = ExtractJSONfield("_GEOM", sBackUpPipe)
        Return True
    End Function


    ''' <summary>
    ''' Gets the manhole number the same way ConsumeAsSTC does, with the same fallback key.
    ''' </summary>
    Private Function CalcPipeIndex(ByVal sMHLine As String, ByVal sPipeLine As String, ByVal sAllPipes As List(Of String), ByVal iPipeCnt As Integer, ByVal sPrimaryPipeGEOM As String) As String
        Dim sMHNum As String = ExtractJSONfield(_sMHNUMfield, sMHLine)
        If sMHNum = "" Then
            sMHNum = ExtractJSONfield(_sMHNUMfield2, sMHLine)
        End If

        Dim sPipeMhNum As String = ExtractJSONfield(_sUPREFfield, sPipeLine)

        'First Do We Have a UpMHNum Match
        If sPipeMhNum = sMHNum Then
            Return "Y"
        End If

        Dim sFOID As String = ExtractJSONfield("_FOID", sPipeLine)
        Dim sMHGEOM As String = ExtractJSONfield("_GEOM", sMHLine)
        Dim sPipeGEOM As String = ExtractJSONfield("_GEOM", sPipeLine)

        Dim iCnt As Integer = CalcDownStreamNumber(sMHNum, sFOID, sAllPipes, sPrimaryPipeGEOM)


        ' Turns the rank into a letter from "A" up: with two lower-bearing incoming pipes the rank
        ' is 2, and 65 + 2 = 67 gives "C".
        Return Convert.ToChar(65 + iCnt).ToString()

    End Function

    ''' <summary>
    ''' True when the point lies within 1.0 coordinate unit of either end of the line. A line that
    ''' yields no point, such as an empty geometry, does not match.
    ''' </summary>
    Private Function MatchingGeom(ByVal sPointGEOM As String, ByVal sLineGeom As String) As Boolean
        Dim oPoint As New dPT3d(sPointGEOM)

        Dim oPoints As New List(Of dPT3d)
        WKTtoPTS(sLineGeom, oPoints)
        If oPoints.Count = 0 Then Return False

        If GetDist(oPoint.X, oPoint.Y, oPoints.First.X, oPoints.First.Y) < 1.0 Then
            Return True
        ElseIf GetDist(oPoint.X, oPoint.Y, oPoints.Last.X, oPoints.Last.Y) < 1.0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Creates a 640×640 white canvas and deletes any earlier image at the target path first. The
    ''' caller owns the bitmap until EndMHSketch disposes it.
    ''' </summary>
    Private Function MkStartMHSketch(ByVal sSketchJPG As String) As Bitmap
        Dim myBMP As New Bitmap(640, 640)
        DeleteFile(sSketchJPG)
        Dim graphicsHandle As Graphics = Graphics.FromImage(myBMP)
        graphicsHandle.FillRectangle(Brushes.White, 0, 0, myBMP.Width, myBMP.Height)
        graphicsHandle.Dispose()
        Return myBMP
    End Function

    ''' <summary>
    ''' Draws the manhole as a filled circle at the centre, one fifth of the width across: on 640 px
    ''' that is a 128 px square at (256, 256). Its radius equals the distance at which pipes start,
    ''' and it is drawn after the pipes.
    ''' </summary>
    Private Function AddMHSketchMH(ByVal myBMP As Bitmap)


        Dim graphicsHandle As Graphics = Graphics.FromImage(myBMP)


        Dim mainRect As Rectangle = New Rectangle((myBMP.Width / 2) - (myBMP.Width / 10), (myBMP.Height / 2) - (myBMP.Height / 10), myBMP.Width / 5, myBMP.Height / 5)

        graphicsHandle.FillEllipse(Brushes.LightGray, mainRect)
        graphicsHandle.DrawEllipse(New Pen(Color.Black, 2), mainRect)

        graphicsHandle.Dispose()

        Return myBMP

    End Function


    ''' <summary>
    ''' Writes PNG data whatever the file extension, then disposes the bitmap. Setting the parameter
    ''' to Nothing clears only this method's copy of the reference.
    ''' </summary>
    Private Sub EndMHSketch(ByVal myBMP As Bitmap, ByVal sJPG As String)

        myBMP.Save(Path.GetFullPath(sJPG), Imaging.ImageFormat.Png)

        myBMP.Dispose()
        myBMP = Nothing

    End Sub

    ''' <summary>
    ''' Draws one pipe as a spoke from the centre along its bearing, with a V mark and its label.
    ''' Incoming pipes use the last-to-first bearing. "X" and "Y" pipes, which leave the manhole,
    ''' use first-to-last and are marked as reversed.
    ''' </summary>
    Private Sub addMHSketchPipe(ByVal myBMP As Bitmap, ByVal sPipeGEOM As String, ByVal sPipeID As String)
        Dim oPoints As New List(Of dPT3d)
        Dim bReverse As Boolean = False
        WKTtoPTS(sPipeGEOM, oPoints)

        Dim dBrg As Double = GetBearing(oPoints.Last.X, oPoints.Last.Y, oPoints.First.X, oPoints.First.Y)
        If sPipeID = "X" Or sPipeID = "Y" Then
            dBrg = GetBearing(oPoints.First.X, oPoints.First.Y, oPoints.Last.X, oPoints.Last.Y)
            bReverse = True
        End If
        Dim oMHCenter As New dPT3d(myBMP.Width / 2, myBMP.Height / 2, 0)

        ' On a 640 px canvas the spoke runs from 64 px to about 213 px from the centre, and the
        ' label sits at 256 px.
        Dim dPipeStartDist As Double = myBMP.Width / 10

        Dim dPipeEndDist As Double = myBMP.Width / 3

        Dim dBreakLength As Double = (myBMP.Width / 2.5)

        Dim dX As Double
        Dim dY As Double

        Dim dX2 As Double
        Dim dY2 As Double

        Dim dX3 As Double
        Dim dY3 As Double

        BrgDistCalc2D(oMHCenter.X, oMHCenter.Y, dBrg, dPipeStartDist, dX, dY)
        ' Positions come out with y increasing upward, so each is mirrored about the centre to
        ' image rows: y = 420 becomes 320 − 100 = 220.
        dY = (myBMP.Height / 2) - (dY - (myBMP.Height / 2))
        BrgDistCalc2D(oMHCenter.X, oMHCenter.Y, dBrg, dPipeEndDist, dX2, dY2)
        dY2 = (myBMP.Height / 2) - (dY2 - (myBMP.Height / 2))

        BrgDistCalc2D(oMHCenter.X, oMHCenter.Y, dBrg, dBreakLength, dX3, dY3)
        dY3 = (myBMP.Height / 2) - (dY3 - (myBMP.Height / 2))

        Dim graphicsHandle As Graphics = Graphics.FromImage(myBMP)

        graphicsHandle.DrawLine(New Pen(Color.Black, 2), Convert.ToInt32(dX), Convert.ToInt32(dY), Convert.ToInt32(dX2), Convert.ToInt32(dY2))

        Dim dPipeSlashRad As Double = (dBreakLength / 2)
        Dim dMidOFSMX As Double
        Dim dMidOFSMY As Double
        Dim dLeftAngX As Double
        Dim dLeftAngY As Double

        Dim dRightAngX As Double
        Dim dRightAngY As Double
        BrgDistCalc2D(oMHCenter.X, oMHCenter.Y, dBrg, dPipeSlashRad, dMidOFSMX, dMidOFSMY)
        ' The V's arms end 20 px either side of the point halfway to the label distance, at right
        ' angles to the pipe. That midpoint is used before being mirrored, so only the arm ends
        ' are flipped.
        BrgDistCalc2D(dMidOFSMX, dMidOFSMY, dBrg + (Math.PI / 2), 20, dLeftAngX, dLeftAngY)
        dLeftAngY = (myBMP.Height / 2) - (dLeftAngY - (myBMP.Height / 2))
        BrgDistCalc2D(dMidOFSMX, dMidOFSMY, dBrg - (Math.PI / 2), 20, dRightAngX, dRightAngY)
        dRightAngY = (myBMP.Height / 2) - (dRightAngY - (myBMP.Height / 2))

        ' The V's tip is moved 20 px outward for reversed pipes and 20 px inward otherwise, so it
        ' points away from the manhole for "X" and "Y" and toward it for the rest.
        Dim dSlashOffset As Double = dPipeSlashRad + IIf(bReverse, 20, -20)

        BrgDistCalc2D(oMHCenter.X, oMHCenter.Y, dBrg, dSlashOffset, dMidOFSMX, dMidOFSMY)
        dMidOFSMY = (myBMP.Height / 2) - (dMidOFSMY - (myBMP.Height / 2))

        graphicsHandle.DrawLine(New Pen(Color.Black, 2), Convert.ToInt32(dMidOFSMX), Convert.ToInt32(dMidOFSMY), Convert.ToInt32(dLeftAngX), Convert.ToInt32(dLeftAngY))
        graphicsHandle.DrawLine(New Pen(Color.Black, 2), Convert.ToInt32(dMidOFSMX), Convert.ToInt32(dMidOFSMY), Convert.ToInt32(dRightAngX), Convert.ToInt32(dRightAngY))


        Dim stringFormat As New StringFormat
        stringFormat.LineAlignment = StringAlignment.Center
        stringFormat.Alignment = StringAlignment.Center

        ' Draw the pipe label.
        graphicsHandle.DrawString(sPipeID, New Font(Drawing.FontFamily.GenericSansSerif, myBMP.Width / 32), Brushes.Black, New Point(Convert.ToInt32(dX3), Convert.ToInt32(dY3)), stringFormat)

        graphicsHandle.Dispose()


    End Sub

    ''' <summary>
    ''' Two passes over the file. The first normalises each line, drops lines with no _CLASS, and
    ''' blanks lines whose class contains Incoming or Outgoing; those are skipped later and never
    ''' written. The second pass writes each kept line in input order, with any manhole record's
    ''' pipes merged into it.
    ''' </summary>
    Private Sub ConsumeAsSTC(ByVal sJFL As String, ByVal sNewJFL As String)
        Dim myLines() As String = File.ReadAllLines(sJFL)

        Dim sCleanLines As New List(Of String)

        ' The output file is overwritten and stays open until every line has been written.
        Dim myWriter As New StreamWriter(sNewJFL)

        Dim sLastForm As String = ""

        For Each sLine As String In myLines

            sLine = mkForceDaldarixJSON(sLine)
            Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
            If sClass.Contains("Incoming") Or sClass.Contains("Outgoing") Then
                sLine = ""
            End If

            If sClass <> "" Then
                sCleanLines.Add(sLine)
            End If

        Next

        For Each sStartLine As String In sCleanLines

            Dim bAttsApplied As Boolean = False

            If sStartLine.Trim = "" Then
                Continue For

            End If
            Dim sForm As String = ExtractJSONfield("_CLASS", sStartLine)
            Dim sMHNum As String = ExtractJSONfield(_sMHNUMfield, sStartLine)
            If sMHNum = "" Then
                sMHNum = ExtractJSONfield(_sMHNUMfield2, sStartLine)
            End If

            If sMHNum = " MH17" Then
                sMHNum = sMHNum

            End If
            ' Only records with both a class and a manhole number gather pipes and get a sketch;
            ' any other line is written unchanged.
            If sForm <> "" And sMHNum <> "" Then

                Dim sFOID As String = ExtractJSONfield("_FOID", sStartLine)
                Dim sMHGEOM As String = ExtractJSONfield("_GEOM", sStartLine)

                Dim sPipes As New List(Of String)

                For Each sLine As String In sCleanLines

                    ' The text search is only a quick filter. A pipe counts when its class
                    ' contains STC or PIPE in any case, one of its three reference fields equals
                    ' the number exactly, and one end of its geometry is within one unit of the
                    ' manhole point.
                    If sLine.Contains(sMHNum) Then

                        Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
                        If sClass.ToUpper.Contains("STC") Or sClass.ToUpper.Contains("PIPE") Then
                            Dim sUpRef As String = ExtractJSONfield(_sUPREFfield, sLine)
                            Dim sDnRef As String = ExtractJSONfield(_sDOWNREFfield, sLine)
                            Dim sRef As String = ExtractJSONfield("Ref", sLine)

                            If sUpRef = sMHNum Or sDnRef = sMHNum Or sRef = sMHNum Then
                                Dim sPipeGEOM As String = ExtractJSONfield("_GEOM", sLine)
                                If MatchingGeom(sMHGEOM, sPipeGEOM) Then
                                    sPipes.Add(sLine)
                                End If
                            End If
                        End If
                    End If


                Next

                ' The sketch file is named after the manhole's trimmed _FOID and saved in the
                ' image library folder.
                Dim sJPGPath As String = GetMyDaldarixDesktopImageLibraryFolder() & "\" & sFOID.Trim & "-AutoSketch.PNG"

                Dim myBMP As Bitmap = MkStartMHSketch(sJPGPath)


                Dim iCnt As Integer = 0

                Dim sPrimaryPipeFOID As String = ""
                Dim sPrimaryPipeGeom As String = ""
                ' The result is ignored. When no pipe leaves the manhole, both values stay empty,
                ' so no rotation is applied and only a pipe with an empty _FOID could get "X".
                FindPrimaryOutgoingPipe(sMHNum, sPipes, sPrimaryPipeFOID, sPrimaryPipeGeom)
                For Each sPipeLine As String In sPipes

                    Dim sPipeClass As String = ExtractJSONfield("_CLASS", sPipeLine)

                    Dim sPipeFOID As String = ExtractJSONfield("_FOID", sPipeLine)

                    Dim sMHPipeGEOM As String = ExtractJSONfield("_GEOM", sPipeLine)
                    Dim sIndex As String = ""

                    If sPipeFOID = sPrimaryPipeFOID Then
                        sIndex = "X"
                    Else
                        sIndex = CalcPipeIndex(sStartLine, sPipeLine, sPipes, iCnt, sPrimaryPipeGeom)


                    End If
                    If sIndex <> "" Then

                        ' Each pipe's fields are appended to the growing manhole line with keys
                        ' tagged by pipe class and letter; the sketch gets the same letter.
                        sStartLine = ConsumeChild(sStartLine, sPipeLine, sPipeClass, sIndex)
                        addMHSketchPipe(myBMP, sMHPipeGEOM, sIndex)
                        iCnt += 1
                    End If


                Next

                AddMHSketchMH(myBMP)

                EndMHSketch(myBMP, sJPGPath)


            End If

            myWriter.WriteLine(sStartLine)

        Next
        myWriter.Close()

    End Sub

    ''' <summary>
    ''' The result goes to TMP-&lt;name&gt; in the temp folder, overwriting any earlier file. Modes
    ''' 101 and 4 use the manhole path. Mode 1 merges children, 2 merges parents and 3 does both.
    ''' Any other mode only appends the job card, which is the first non-blank line.
    ''' </summary>
    Public Function CombineRelations(ByVal sJFL As String, ByVal iCombineParentAndChilds As Integer) As String
        Dim sTMPRN As String = GetTempFolder() & "\TMP-" & Path.GetFileName(sJFL)
        If iCombineParentAndChilds = 101 Or iCombineParentAndChilds = 4 Then
            Call ConsumeAsSTC(sJFL, sTMPRN)
            Return sTMPRN
        End If

        Dim myLines() As String = File.ReadAllLines(sJFL)
        Dim myWriter As New StreamWriter(sTMPRN)

        Dim sJobCardLine As String = ""

        For Each sLine As String In myLines
            Dim bAttsApplied As Boolean = False
            If sLine.Trim = "" Then
                Continue For

            End If
            ' The job-card line is also merged into its own line, like every other line.
            If sJobCardLine = "" Then sJobCardLine = sLine
            Dim sForm As String = ExtractJSONfield("_CLASS", sLine)
            If sForm <> "" Then
                If iCombineParentAndChilds = 1 Or iCombineParentAndChilds = 3 Then
                    'Calculate Children
                    Dim sClass As String = sForm

                    Dim oChildren As List(Of String) = GetFormChildrenList(sClass)

                    If oChildren.Count > 0 Then
                        Dim sFOID As String = ExtractJSONfield("_FOID", sLine)

                        Dim lCnt As Integer = 0
                        ' Scans every line, this one included. A line is a child when the join
                        ' field named for its form holds this line's _FOID. Children are numbered
                        ' 1, 2, … in file order, giving tags such as ".Form-1".
                        For Each sTestLine As String In myLines

                            Dim sChildForm As String = ExtractJSONfield("_CLASS", sTestLine)
                            If sChildForm <> "" Then

                                Dim sJOINfield As String = GetFormJoinField(sChildForm, sClass)

                                If sJOINfield <> "" Then
                                    'DOes Parent FOID Matches
                                    Dim sChildJoin As String = ExtractJSONfield(sJOINfield, sTestLine)
                                    If sChildJoin = sFOID Then
                                        'Do consume this
                                        sLine = ConsumeChild(sLine, sTestLine, sChildForm, (lCnt + 1).ToString)

                                        ' The job card is appended again after each merged record,
                                        ' so a line with two children carries two copies.
                                        sLine = ConsumeChild(sLine, sJobCardLine, "JobCard", "")

                                        bAttsApplied = True
                                        lCnt += 1
                                    End If
                                End If


                            End If

                        Next
                    End If
                End If

                'Now Consume Parents
                If iCombineParentAndChilds = 2 Or iCombineParentAndChilds = 3 Then
                    LogToFile("Combining " & sForm)
                    Dim oParentForms As List(Of String) = GetFormParentList(sForm)
                    LogToFile("ParentFormCount" & oParentForms.Count)

                    If oParentForms.Count > 0 Then

                        For Each sParentForm As String In oParentForms
                            LogToFile("LookingForPArentIn" & sParentForm)
                            ' Reads this line's join field for the parent form and merges each
                            ' line of that form whose _FOID equals it; parents are tagged with the
                            ' form name only, with no number.
                            Dim sParentField As String = GetFormJoinField(sForm, sParentForm)
                            LogToFile("sParentField" & sParentField)
                            Dim sParentFOID As String = ExtractJSONfield(sParentField, sLine)
                            LogToFile("sParentFOID" & sParentFOID)
                            If sParentField <> "" And sParentFOID <> "" Then

                                For Each sTestLine As String In myLines

                                    Dim sFormTest As String = ExtractJSONfield("_CLASS", sTestLine)
                                    LogToFile("Testing" & sFormTest & "=" & sParentForm)
                                    If sFormTest = sParentForm Then
                                        LogToFile("TypeMatch")
                                        Dim sFOIDTest As String = ExtractJSONfield("_FOID", sTestLine)
                                        LogToFile("Testing" & sFOIDTest & "=" & sParentFOID)
                                        If sFOIDTest = sParentFOID Then
                                            LogToFile("consume" & sParentFOID)
                                            sLine = ConsumeChild(sLine, sTestLine, sParentForm, "")
                                            sLine = ConsumeChild(sLine, sJobCardLine, "JobCard", "")
                                            bAttsApplied = True
                                            LogToFile("sLine" & sLine)
                                        End If
                                    End If


                                Next
                            End If
                        Next
                    End If
                End If

            End If
            ' Lines with no merged child or parent still get exactly one job-card copy, so every
            ' written line carries it.
            If bAttsApplied = False Then
                sLine = ConsumeChild(sLine, sJobCardLine, "JobCard", "")
            End If
            myWriter.WriteLine(sLine)

        Next
        myWriter.Close()

        Return sTMPRN
    End Function

End Class
