' Converts two kinds of XML input into JFL text files, where each line holds one JSON-style object
' record. ConvertXMLtoJFL repairs stray ampersands and writes one Animal record per Animals
' element. It then gathers keeper, address and test fields, renames the output after the keeper
' and herd plus a running count, and hands a summary back through sEXTRA. A pregnancy filter and a
' job-status drop file may follow, depending on stored state and the output path.
' ConvertLandXMLtoJFL walks LandXML surfaces, keeping points in memory and writing one triangle
' record per face, and SetConversionSetting stores the one setting read during ConvertXMLtoJFL.
Imports System.IO
Imports System.Xml
Imports pelrito.pelritoPostGIS

Public Class JFLtoXML
    'Test Type list, values being the name to check in the xml, first part the pelritoDigitiser name next part the 2CD name
    'THIS MUST CORRESPOND TO THE PELRITO VERSION OF THE XML FILE
    Private _sTestTypes As String = "1| Round Test,2| New herd S.C.T.,4| Reactor re-test,5a| Classification related S.C.T,5b| Associated to a reactor herd,5c| High incidence area / DED /Misc C.T.,5d| Factory return S.C.T.(herd),5e| OTF regain status S.C.T.,5f| Backward trace S.C.T. (herd),7a| Post depopulation C.T.,7b| Post de-restriction C.T.,8| Contiguous herd test,9a| Factory lesion retest,10a| Balance of herd test(factory lesion),10b| Balance of herd test(pos private/misc test),10c| Balance of herd test(pos inc retest),10d| Balance of herd test(pos fwd trace S.C.T.),3| Inconclusive re-test,5d| Factory return S.C.T. (animal),5g| Forward trace S.C.T. (animal),6| Private Test,5H| Miscellaneous Animal Test"
    ''' <summary>
    ''' Interp codes use the same "code| label" layout as the test types, so ExpandListOption can
    ''' match the text before the bar.
    ''' </summary>
    Private _sTestInterps As String = "STA| Standard,SEV| Severe"

    Private _sXMLJobMeasurementType As String = ""    'can be set before the conversion function called to get around fundemental flaw in test type data in offical xml (misleading)

    Public Event eProgress(ByVal sMSG As String)

    ''' <summary>
    ''' Spaces out a raw animal tag by its prefix; the IE and NL/AT prefixes are checked before
    ''' length, so a long IE tag never takes the UK branch.
    ''' </summary>
    Private Function mkFormatedTag(ByVal sVal As String) As String
        If sVal.StartsWith("IE") Then   ' Irish conversion, maybe this will be the standard, to be decided later
            ' IE tags need at least 10 characters; for example "IE1234567890123" gives "IE1234567
            ' 8 90123".
            Return sVal.Substring(0, 9) + " " + sVal.Substring(9, 1) + " " + sVal.Substring(10)

        ElseIf sVal.StartsWith("NL") Or sVal.StartsWith("AT") Then
            ' Only the two-letter prefix is split off, so "NL123456" becomes "NL 123456".
            Return sVal.Substring(0, 2) + " " + sVal.Substring(2)

        ElseIf sVal.Length >= 15 Then
            'UK format
            sVal = sVal.Substring(sVal.Length - 12)
            ' Keeps the last 12 characters, grouped 2-5-1-4; for example "UK000123456789012" keeps
            ' "123456789012" and returns "12 34567 8 9012".
            Return sVal.Substring(0, 2) + " " + sVal.Substring(2, 5) + " " + sVal.Substring(7, 1) + " " + sVal.Substring(8)
        Else
            ' Tags shorter than 15 characters with no known prefix are returned unchanged.
            Return sVal
        End If
    End Function

    ''' <summary>
    ''' Replaces each character that is invalid in a file name with a space, so keeper names can be
    ''' used to build the renamed JFL path.
    ''' </summary>
    Private Function mkFileNamePart(ByVal sVal As String) As String
        For Each c As Char In Path.GetInvalidFileNameChars()
            sVal = sVal.Replace(c, " "c)
        Next
        Return sVal
    End Function

    ''' <summary>
    ''' The counter file sits two folders above the JFL's folder and is shared by every conversion
    ''' writing there; with no file the count starts at 1, and a file holding "41" is rewritten as
    ''' "42", which is returned.
    ''' </summary>
    Private Function GetJobCount(ByVal sJFL As String) As String
        Dim i As Integer = 1
        Dim sAssFile As String = Path.GetDirectoryName(sJFL) & "\..\..\AssignmentCount.txt"
        If File.Exists(sAssFile) Then
            Dim ss As String = File.ReadAllText(sAssFile)
            i = pelritoUtils.ToInt(ss)
            i = i + 1
        End If
        File.WriteAllText(sAssFile, i.ToString())
        Return i.ToString()
    End Function


    ''' <summary>
    ''' Writes a one-record JFL announcing a job status: a header line, then a JobStatus record at
    ''' the origin whose id is "TRS-" plus the job name; sEXTRA is spliced in as ready-made,
    ''' comma-terminated pairs.
    ''' </summary>
    Private Sub DropJobStatusJFL(ByVal sJobName As String, sCompany As String, sUser As String, sStatus As String, sEXTRA As String)
        Dim sHD As String = pelritoUtils.mkExtendedJobHeader(sJobName, "", sUser, "", "", "", "")
        sHD = pelritoUtils.UpdateJSONField("Company", sCompany, sHD)
        Dim sGeom As String = "POINT(0 0)"
        Dim sJSON As String = "{"
        sJSON &= pelritoUtils.mkJSONpair("_FOID", "TRS-" & sJobName) & ","
        sJSON &= pelritoUtils.mkJSONpair("_CLASS", "JobStatus") & ","
        sJSON &= pelritoUtils.mkJSONpair("_GEOM", sGeom) & ","
        sJSON &= pelritoUtils.mkJSONpair("JobStatus", sStatus) & ","
        sJSON &= sEXTRA
        ' Trim removes commas from both ends, so the record is closed correctly whether sEXTRA is
        ' empty or ends in a comma, and it then ends in "}," like the animal lines.
        sJSON = sJSON.Trim(",") & "},"

        Dim sTarget As String = "C:\DaldaRix\Digitiser\JFLQueue"
        ' If the queue folder is absent, nothing is written and no error is reported.
        If Not Directory.Exists(sTarget) Then
            Exit Sub
        End If

        Dim sJFL As String = sTarget & "\" & sJobName & ".JFL"
        pelritoUtils.WriteCompleteFile(sJFL, sHD & Environment.NewLine & sJSON)
    End Sub

    'Note the currrent list option from the XML batch xml file (short syntax) must be matched to populate the JFL 
    Private Function ExpandListOption(ByVal sShort As String, ByVal sOptionList As String) As String
        ' Returns the whole matching entry, so "STA" becomes "STA| Standard"; the first entry
        ' whose text before the bar matches wins, which matters because "5d" appears twice in the
        ' test type list, and unmatched codes come back as given.
        Dim sOptions() As String = sOptionList.Split(",")
        For Each sOpt As String In sOptions
            If pelritoUtils.getCSVField(0, sOpt, "|") = sShort Then
                Return sOpt
            End If
        Next
        Return sShort
    End Function

    'If the file contains a & then replace it with "and" to stop the & breaking the XML load
    Private Sub FixBrokenXML(ByVal sXML As String)
        Dim sAllText As String = File.ReadAllText(sXML)

        ' Files with no ampersand are left untouched on disk.
        If Not sAllText.Contains("&") Then
            Exit Sub
        End If

        ' A bare ampersand is replaced; one that begins an entity reference such as &lt; stays. The
        ' source file is rewritten on disk.
        sAllText = System.Text.RegularExpressions.Regex.Replace(sAllText, "&(?!#?\w+;)", "and")
        File.WriteAllText(sXML, sAllText)

    End Sub

    ''' <summary>
    ''' sJFL may come back as a renamed path, sEXTRA is appended to rather than replaced, sErrorMsg
    ''' is not set, and the only return is True, so failures surface as exceptions.
    ''' </summary>
    Public Function ConvertXMLtoJFL(ByVal sXML As String, ByRef sJFL As String, ByRef sErrorMsg As String, ByRef sEXTRA As String) As Boolean

        ' The repair must run before Load, because a bare ampersand makes the XML load fail.
        FixBrokenXML(sXML)

        Dim xmlDoc As XmlDataDocument = New XmlDataDocument()
        Dim xmlnode As XmlNodeList
        Dim i As Integer = 0
        Dim str As String = ""
        ' Creating the writer creates or overwrites the target file before any input is read.
        Dim outTheFarm As StreamWriter = New StreamWriter(sJFL)
        Dim inTheXML As StreamReader = New StreamReader(sXML)
        Dim sXMLName As String = Path.GetFileNameWithoutExtension(sXML)

        xmlDoc.Load(inTheXML)

        ' read animals form xml and add to JFL

        xmlnode = xmlDoc.GetElementsByTagName("HPXML")
        ' Either root tag is accepted; with neither, the JFL stays empty, but the herd details
        ' below are still gathered and the rename still happens.
        If xmlnode.Count = 0 Then
            xmlnode = xmlDoc.GetElementsByTagName("HHXML")

        End If
        If xmlnode.Count > 0 Then
            ' Every Animals element anywhere in the document becomes one record line, whatever its
            ' depth.
            xmlnode = xmlDoc.GetElementsByTagName("Animals")
            For i = 0 To xmlnode.Count - 1

                Dim sJSON As String = "{"
                Dim sGeom As String = "POINT(0 0)"
                ' Each animal starts at the origin with a green style and a Not Started status,
                ' before its own fields are added.
                Dim sStyle As String = "Green,3"
                sJSON &= pelritoUtils.mkJSONpair("_CLASS", "Animal") & ","
                sJSON &= pelritoUtils.mkJSONpair("XML", sXMLName) & ","
                sJSON &= pelritoUtils.mkJSONpair("_GEOM", sGeom) & ","
                sJSON &= pelritoUtils.mkJSONpair("_STYLE", sStyle) & ","
                sJSON &= pelritoUtils.mkJSONpair("TaskStatus", "Not Started") & ","

                Dim oneinside As XmlNode = xmlnode(i)
                ' Each child element becomes a pair named after the element and valued by its
                ' inner text.
                For n As Integer = 0 To oneinside.ChildNodes.Count - 1

                    'Get name value pair
                    Dim sFoundName As String = oneinside.ChildNodes(n).Name
                    Dim sFoundVal As String = oneinside.ChildNodes(n).InnerText
                    Dim sSaveFoundName As String
                    ' The tag element adds formatted Tag, rawtag and Group pairs, then is itself
                    ' written as _FOID with a random three-character prefix, so two records with
                    ' the same tag can still get different ids.
                    If sFoundName = "animal-tag-no" Then
                        sSaveFoundName = sFoundVal
                        sFoundVal = mkFormatedTag(sFoundVal)
                        sJSON &= pelritoUtils.mkJSONpair("Tag", sFoundVal) & ","
                        sJSON &= pelritoUtils.mkJSONpair("rawtag", sSaveFoundName) & ","
                        sJSON &= pelritoUtils.mkJSONpair("Group", "To Be Inspected") & ","

                        sFoundName = "_FOID"
                        sFoundVal = pelritoUtils.RandomString(3) & "-" + sFoundVal
                    End If
                    'create OK name value pair
                    If sFoundName = "class" Then
                        sFoundName = "animalclass"
                    End If
                    If sFoundName.Contains("-") Then
                        ' Hyphenated names are wrapped in quotes, so animal-class-result is stored
                        ' under a quoted key; this is why the pregnancy filter looks it up with
                        ' the quotes included.
                        sFoundName = """" & sFoundName & """"
                    End If
                    sJSON &= pelritoUtils.mkJSONpair(sFoundName, sFoundVal) & ","

                Next n
                ' The trailing comma is dropped and "}," is appended, giving one record per line.
                sJSON = sJSON.Trim(",") & "},"
                outTheFarm.WriteLine(sJSON)
            Next
        End If

        ' The output file is closed here because the rename and the filter below reopen it by
        ' path.
        outTheFarm.Close()
        inTheXML.Close()


        'Find the meain details for the farm, herd test type and interp and reexpand the options in the list (from abbreviate values in xml)
        Dim sHerdid = "HerdID-123"
        Dim sTestid As String = "NoTestID"
        Dim sBRTestType As String = ""
        Dim sBRFee As String = ""
        Dim sTBTestType As String = ""
        Dim sTBFee As String = ""
        Dim sInterp As String = ""
        ' With exactly one hyphen in the file name, "1234-5678" gives herd 1234 and test 5678; the
        ' herd-no and tb-test-id elements read below override these values when present.
        If pelritoUtils.getCharCount(sXMLName, "-") = 1 Then
            sHerdid = pelritoUtils.getCSVField(0, sXMLName, "-")
            sTestid = pelritoUtils.getCSVField(1, sXMLName, "-")
        End If

        Dim sFarmA As String = ""
        Dim sFarmB As String = ""
        Dim sHouse As String = ""
        Dim sStreet As String = ""

        ' Only the first occurrence of each element is used; sEXTRA collects forename, surname and
        ' both address lines, separated by spaces.
        xmlnode = xmlDoc.GetElementsByTagName("keeper-forename")
        If xmlnode.Count > 0 Then
            sEXTRA &= xmlnode.Item(0).InnerText & " "
            sFarmB = xmlnode.Item(0).InnerText
        End If
        xmlnode = xmlDoc.GetElementsByTagName("keeper-surname")
        If xmlnode.Count > 0 Then
            sEXTRA &= xmlnode.Item(0).InnerText & " "
            sFarmA &= xmlnode.Item(0).InnerText
            sHouse = xmlnode.Item(0).InnerText
        End If

        xmlnode = xmlDoc.GetElementsByTagName("address-line-1")
        If xmlnode.Count > 0 Then
            sStreet = xmlnode.Item(0).InnerText
            ' Quote marks are stripped from the address in both escaped and literal form before it
            ' goes into sEXTRA and the farm id.
            sStreet = sStreet.Replace("&quot;", "")
            sStreet = sStreet.Replace(""";", "")
            sStreet = sStreet.Replace("""", "")
            sEXTRA &= sStreet & " "
            sFarmA &= " " & sStreet
        End If

        xmlnode = xmlDoc.GetElementsByTagName("address-line-2")
        If xmlnode.Count > 0 Then
            Dim sStreet2 As String = xmlnode.Item(0).InnerText
            sStreet2 = sStreet2.Replace(""";", "")
            sStreet2 = sStreet2.Replace("&quot;", "")
            sStreet2 = sStreet2.Replace("""", "")
            sEXTRA &= sStreet2 & " "
        End If


        xmlnode = xmlDoc.GetElementsByTagName("tb-test-id")
        If xmlnode.Count > 0 Then
            sTestid = xmlnode.Item(0).InnerText
        End If

        xmlnode = xmlDoc.GetElementsByTagName("herd-no")
        If xmlnode.Count > 0 Then
            sHerdid = xmlnode.Item(0).InnerText
        End If

        xmlnode = xmlDoc.GetElementsByTagName("interp-level")
        If xmlnode.Count > 0 Then
            sInterp = xmlnode.Item(0).InnerText
        End If

        xmlnode = xmlDoc.GetElementsByTagName("tb-test-type")
        If xmlnode.Count > 0 Then
            sTBTestType = xmlnode.Item(0).InnerText
        End If
        xmlnode = xmlDoc.GetElementsByTagName("br-test-type")
        If xmlnode.Count > 0 Then
            sBRTestType = xmlnode.Item(0).InnerText
        End If

        xmlnode = xmlDoc.GetElementsByTagName("tb-fee-ind")
        If xmlnode.Count > 0 Then
            sTBFee = xmlnode.Item(0).InnerText
        End If
        ' A missing or empty fee indicator becomes "NA", and the BR fee below is handled the same
        ' way.
        If sTBFee = "" Then
            sTBFee = "NA"
        End If

        xmlnode = xmlDoc.GetElementsByTagName("br-fee-ind")
        If xmlnode.Count > 0 Then
            sBRFee = xmlnode.Item(0).InnerText
        End If
        If sBRFee = "" Then
            sBRFee = "NA"
        End If

        ' Re-constitute old herd info with new interp/test type /test inbstruction info
        If Not sHouse = "" Then
            sHouse = sHouse.Replace("'", " ")
            sFarmB = sFarmB.Replace("'", " ")
            sHouse = sHouse.Replace("&", "and")
            sFarmB = sFarmB.Replace("&", "and")
            Dim sNewJFL As String = Path.GetDirectoryName(sJFL) + "\" + mkFileNamePart(sHouse + " " + sFarmB + "-" + sHerdid) + "-" + GetJobCount(sJFL) + ".JFL"

            pelritoUtils.RenameFile(sJFL, sNewJFL)
            ' The caller sees the new path through the ByRef argument, and the filter and status
            ' drop below also use it.
            sJFL = sNewJFL
        End If

        ' Interp and TB test type are expanded to their full list entries; the BR test type is
        ' left as read.
        sInterp = ExpandListOption(sInterp, Me._sTestInterps)
        sTBTestType = ExpandListOption(sTBTestType, Me._sTestTypes)


        ' Trimming before the bar is appended removes the trailing space left by the address
        ' parts.
        sEXTRA = sEXTRA.Trim()

        Dim sHH As String = "HerdID=" + sHerdid + "+TestID=" + sTestid + "+FarmID=" + sFarmA + "+br-test-id=" + sBRTestType + "+tb-fee-ind=" + sTBFee + "+br-fee-ind=" + sBRFee + "+tb-test-type=" + sTBTestType + "+interp-level=" + sInterp
        ' Bars from expanded entries become " BARCHAR ", so the single bar added next is the only
        ' one separating the address text from this summary; for example "tb-test-type=1| Round
        ' Test" becomes "tb-test-type=1 BARCHAR  Round Test".
        sHH = sHH.Replace("|", " BARCHAR ")
        sEXTRA += "|" & sHH

        'If the job type is pregnancy then filter the JFL file for only CO plus HE animals
        If _sXMLJobMeasurementType = "Pregnancy" Then
            ' Filtering runs on the renamed file, after all records have been written and the
            ' writer closed.
            FilterAnimalJFLPregnancyTestOnly(sJFL)
        End If

        ' If the job is being imported from form the pelrito IN box the this must be the first time the JFL is found...add it to the JFL inbox queue in the universe
        If sJFL.Contains("Outbox") Then
            ' User and company are taken from folder levels of the output path, and only the first
            ' space-separated word of the company is kept.
            Dim sUser As String = pelritoUtils.GetFolderLevel(1, sJFL)
            Dim sCompany As String = pelritoUtils.GetFolderLevel(4, sJFL)
            sCompany = pelritoUtils.getCSVField(0, sCompany, " ")
            Dim sClueJson As String = pelritoUtils.mkJSONpair("HerdID", sHerdid) & "," & pelritoUtils.mkJSONpair("TestID", sTestid) & "," & pelritoUtils.mkJSONpair("FarmID", sFarmA) & "," & pelritoUtils.mkJSONpair("TBFeeType", sTBFee) & ","

            ' The measurement type is included only when it was set through SetConversionSetting
            ' beforehand.
            If Not _sXMLJobMeasurementType = "" Then
                sClueJson &= pelritoUtils.mkJSONpair("JobMeasurementType", _sXMLJobMeasurementType) + ","
            End If
            DropJobStatusJFL(Path.GetFileNameWithoutExtension(sJFL), sCompany, sUser, "Assigned", sClueJson)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Rewrites the JFL, keeping every non-Animal line and only those Animal lines whose
    ''' animal-class-result is CO or HE.
    ''' </summary>
    Private Sub FilterAnimalJFLPregnancyTestOnly(sJFL As String)
        ' All lines are read into memory first, because the writer opened next truncates the same
        ' file.
        Dim sa() As String = File.ReadAllLines(sJFL)
        Dim so As New StreamWriter(sJFL)
        For Each sLine As String In sa
            Dim bKeep As Boolean = True
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            If sClass = "Animal" Then
                Dim sSex As String = pelritoUtils.ExtractJSONfield("Sex", sLine)
                Dim sResult As String = pelritoUtils.ExtractJSONfield("""animal-class-result""", sLine)
                If Not (sResult = "CO" Or sResult = "HE") Then
                    bKeep = False
                End If
            End If
            If bKeep = True Then
                so.WriteLine(sLine)
            End If
        Next
        so.Close()
    End Sub

    ''' <summary>
    ''' LandXML lists a point as northing, easting, elevation, so the second value is passed first;
    ''' for example "100 200 5" is passed as 200, 100, 5.
    ''' </summary>
    Private Function mkTriangleNodeJSON(ByVal sID As String, ByVal sXYZ As String) As String
        Dim sJSON As String = "{"
        Dim pt As New pelritoMaths.dPT3d(pelritoUtils.getCSVFieldN(1, sXYZ, " "), pelritoUtils.getCSVFieldN(0, sXYZ, " "), pelritoUtils.getCSVFieldN(2, sXYZ, " "))
        Dim sGeomWKT As String = pt.asWKT()

        sJSON &= pelritoUtils.mkJSONpair("_FOID", sID) & ","
        sJSON &= pelritoUtils.mkJSONpair("_CLASS", "TRINODE") & ","
        sJSON &= pelritoUtils.mkJSONpair("_GEOM", sGeomWKT) & ","
        ' Unlike the animal lines, these records end in "}" with no trailing comma.
        sJSON = sJSON.TrimEnd(",") & "}"
        Return sJSON
    End Function

    'Find the multipoint line object in the JSON (using foid match) and splice to gether the triangle
    Private Function mkTrianglGeom(ByVal p1 As String, p2 As String, p3 As String, sPNTLines As List(Of String)) As String

        Dim sp1 As String = ""
        Dim sp2 As String = ""
        Dim sp3 As String = ""
        ' Each face scans every stored point line, so the work grows with points times faces.
        For Each sLine As String In sPNTLines
            Dim sFOID As String = pelritoUtils.ExtractJSONfield("_FOID", sLine)
            If p1 = sFOID Then
                sp1 = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
            End If
            If p2 = sFOID Then
                sp2 = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
            End If
            If p3 = sFOID Then
                sp3 = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
            End If
        Next
        ' If any vertex id has no stored point, an empty result tells the caller to skip the face.
        If sp1 = "" Or sp2 = "" Or sp3 = "" Then
            Return ""
        End If
        Dim sList As New List(Of pelritoMaths.dPT3d)
        Dim d1 As New pelritoMaths.dPT3d(sp1)
        Dim d2 As New pelritoMaths.dPT3d(sp2)
        Dim d3 As New pelritoMaths.dPT3d(sp3)
        sList.Add(d1)
        sList.Add(d2)
        sList.Add(d3)
        Return pelritoMaths.PolyLinetoWKT(sList, True)

    End Function


    Private Function mkTriangleJSON(ByVal sFoidPrefix As String, ByVal sV1V2V3 As String, ByVal sPNTLines As List(Of String)) As String
        ' The face text holds three space-separated point ids; with prefix "abc" and face "3 7 9"
        ' the id becomes "abc-3-7-9".
        Dim sFoid As String = sV1V2V3.Replace(" ", "-")
        Dim sGeom As String = mkTrianglGeom(pelritoUtils.getCSVField(0, sV1V2V3, " "), pelritoUtils.getCSVField(1, sV1V2V3, " "), pelritoUtils.getCSVField(2, sV1V2V3, " "), sPNTLines)
        If sGeom = "" Then Return ""
        Dim sJSON As String = "{"
        sJSON &= pelritoUtils.mkJSONpair("_FOID", sFoidPrefix & "-" & sFoid) & ","
        sJSON &= pelritoUtils.mkJSONpair("_CLASS", "DTMTRI") & ","
        sJSON &= pelritoUtils.mkJSONpair("_GEOM", sGeom) & ","
        sJSON &= pelritoUtils.mkJSONpair("_STYLE", "Yellow,1") & ","

        sJSON = sJSON.TrimEnd(",") & "}"
        Return sJSON
    End Function


    ''' <summary>
    ''' Points are only held in memory and never written; only triangles reach the file, and
    ''' sErrorMsg and sEXTRA are not used.
    ''' </summary>
    Public Function ConvertLandXMLtoJFL(ByVal sXML As String, ByRef sJFL As String, ByRef sErrorMsg As String, ByRef sEXTRA As String) As Boolean

        'Do points first saving as a list

        Dim xmlDoc As XmlDataDocument = New XmlDataDocument()
        Dim xmlnode As XmlNodeList
        Dim i As Integer = 0
        Dim str As String = ""
        Dim outTheFarm As StreamWriter = New StreamWriter(sJFL)
        Dim inTheXML As StreamReader = New StreamReader(sXML)
        Dim sXMLName As String = Path.GetFileNameWithoutExtension(sXML)
        xmlDoc.Load(inTheXML)

        'An arrat of the point lines to be reacalled whne writing the surfaces lines
        Dim sPNTLines As New List(Of String)
        ' A single random prefix is shared by the triangles of every surface in this call.
        Dim sSurfaceNumber As String = pelritoUtils.RandomString(3)
        ' Only the first Surfaces element is read; its children are walked down to each
        ' Definition's Pnts and Faces.
        xmlnode = xmlDoc.GetElementsByTagName("Surfaces")
        If xmlnode.Count > 0 Then

            Dim l1En As XmlNode = xmlnode(0)
            Dim l1Count As Integer = l1En.ChildNodes.Count
            For i = 0 To l1Count - 1

                Dim l2En As XmlNode = l1En.ChildNodes(i)
                Dim l2Count As Integer = l2En.ChildNodes.Count
                For n As Integer = 0 To l2Count - 1

                    Dim l3En As XmlNode = l2En.ChildNodes(n)
                    Dim sName As String = l3En.Name
                    If sName = "Definition" Then
                        Dim l3ECount As Integer = l3En.ChildNodes.Count
                        For m As Integer = 0 To l3ECount - 1

                            Dim l4En As XmlNode = l3En.ChildNodes(m)
                            Dim sNodeName As String = l4En.Name

                            If sNodeName = "Pnts" Then
                                Dim l4c As Integer = l4En.ChildNodes.Count
                                Dim gCount As XmlNode = l4En
                                For iPnt As Integer = 0 To l4c - 1
                                    Dim l5En As XmlNode = gCount.ChildNodes(iPnt)
                                    ' Each point element must carry an id attribute, which faces
                                    ' refer to.
                                    Dim sfoid As String = l5En.Attributes("id").Value
                                    Dim sCoords As String = l5En.InnerText
                                    Dim sTriNode As String = mkTriangleNodeJSON(sfoid, sCoords)
                                    sPNTLines.Add(sTriNode)
                                Next

                            ElseIf sNodeName = "Faces" Then

                                ' Faces can only use points already collected, so Pnts must come
                                ' before Faces; points from earlier surfaces stay in the list and
                                ' can also match.
                                Dim l4c As Integer = l4En.ChildNodes.Count
                                Dim gCount As XmlNode = l4En
                                For iFace As Integer = 0 To l4c - 1
                                    Dim l5En As XmlNode = gCount.ChildNodes(iFace)
                                    Dim sv1v2v3 As String = l5En.InnerText
                                    Dim sTri As String = mkTriangleJSON(sSurfaceNumber, sv1v2v3, sPNTLines)
                                    If Not sTri = "" Then
                                        outTheFarm.WriteLine(sTri)
                                    End If

                                Next
                            End If

                        Next

                    End If

                Next
            Next
        End If
        outTheFarm.Close()
        inTheXML.Close()
        Return True
    End Function

    ''' <summary>
    ''' Only JobMeasurementType is recognised, and other settings are ignored; the value stays for
    ''' every later conversion on the same instance.
    ''' </summary>
    Public Sub SetConversionSetting(sSetting As String, sVal As String)
        If sSetting = "JobMeasurementType" Then
            _sXMLJobMeasurementType = sVal
        End If
    End Sub

End Class
