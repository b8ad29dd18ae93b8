' Holds a set of one-off maintenance tools on the frmExtras form. Each link label handler asks for
' its inputs with InputBox and then calls a private worker routine that reads and rewrites files
' on disk. The workers mark web folders with a maxIntensity.txt file, resample images to JPEG, and
' split or rewrite JFL files. A JFL file holds one record per line, and its fields are read and
' replaced through the pelritoUtils JSON helpers. Other workers merge tab-separated rows and
' evaluate a coordinate transform or a grid interpolation. The only shared state is the pair of
' counters that SetMaxIntensities increments and LinkLabel6 resets and reports.
Imports System.IO
Imports System.Drawing.Imaging
Imports pelritoUtils

Partial Public Class frmExtras
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Count of index.html folders whose maxIntensity.txt was deleted; reset by LinkLabel6 before
    ''' each run.
    ''' </summary>
    Dim _iNormalcnt As Integer
    ''' <summary>
    ''' Count of index.html folders that were given a maxIntensity.txt; reset by LinkLabel6 before
    ''' each run.
    ''' </summary>
    Dim _iFixedcnt As Integer
    Friend WithEvents txtSingle As System.Windows.Forms.TextBox
    Friend WithEvents txtMultiple As System.Windows.Forms.TextBox

    Private Sub lnkBuildArchive_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkBuildArchive.LinkClicked
        ' The message box appears only after BuildESBArchive returns; if it throws, no message is
        ' shown.
        BuildESBArchive("C:\daldarix\Docs\WebData\ESB\old templates")
        MessageBox.Show("done")
    End Sub

    Private Sub lnkManualWMS_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkManualWMS.LinkClicked
        Dim frm As New frmGenCache
        ' The dialog is seeded with a fixed 1000 by 1000 rectangle from (100000, 200000) to
        ' (101000, 201000) at zero height.
        frm.myInit(New pelritoMaths.dRECT3d(New pelritoMaths.dPT3d(100000, 200000, 0), New pelritoMaths.dPT3d(101000, 201000, 0)))
        frm.ShowDialog(Me)


    End Sub

    ''' <summary>
    ''' Walks the folder tree depth first, handling subfolders before the folder's own index.html,
    ''' and updates the two form counters. A missing folder ends the call quietly, so a bad root
    ''' gives counts of 0v0.
    ''' </summary>
    Private Sub SetMaxIntensities(sSearchFolder As String)
        If Directory.Exists(sSearchFolder) = False Then Exit Sub
        Dim sFolders As String()
        Dim sIndexFile As String()
        sFolders = Directory.GetDirectories(sSearchFolder)
        For Each s As String In sFolders
            SetMaxIntensities(s)

        Next
        sIndexFile = Directory.GetFiles(sSearchFolder, "index.html")
        For Each s As String In sIndexFile
            ' Backslashes and forward slashes are treated alike. The test needs a separator on
            ' both sides of libs, so folders below a libs folder are skipped, while a path ending
            ' in libs itself is still processed.
            If sSearchFolder.Replace("/", "\").Contains("\libs\") Then
            Else
                Dim sIndexData As String = File.ReadAllText(s)
                Dim smaxIntensity As String = Path.GetDirectoryName(s) & "\maxIntensity.txt"
                ' A page that mentions setIntensityMax gets a maxIntensity.txt holding 25000. Any
                ' other page has that file removed, so rerunning the tool brings every folder in
                ' line with its page.
                If sIndexData.Contains("setIntensityMax") Then
                    WriteCompleteFile(smaxIntensity, "25000")
                    _iFixedcnt += 1
                Else
                    pelritoUtils.DeleteFile(smaxIntensity)
                    _iNormalcnt += 1
                End If
            End If
        Next
    End Sub

    Private Sub LinkLabel6_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel6.LinkClicked
        ' The counters must be zeroed here, because SetMaxIntensities only adds to them and they
        ' persist between clicks.
        Dim sFolder As String = InputBox("Root Potree Folder", , "F:\wwwroot\potree")
        Me._iNormalcnt = 0
        Me._iFixedcnt = 0
        SetMaxIntensities(sFolder)
        ' The message reports fixed folders first, then normal ones, for example "Done 3v12".
        MessageBox.Show("Done " & Me._iFixedcnt & "v" & Me._iNormalcnt)

    End Sub

    ''' <summary>
    ''' Returns the first codec in the list whose FormatID equals the requested format's Guid, or
    ''' Nothing if none matches.
    ''' </summary>
    Private Function GetEncoder(ByVal format As ImageFormat) As ImageCodecInfo

        Dim codecs As ImageCodecInfo() = ImageCodecInfo.GetImageDecoders()

        Dim codec As ImageCodecInfo
        For Each codec In codecs
            If codec.FormatID = format.Guid Then
                Return codec
            End If
        Next codec
        Return Nothing

    End Function

    ''' <summary>
    ''' Writes a scaled JPEG copy at quality 50. Both dimensions are multiplied by dRatio and
    ''' rounded by CInt, so a 4000x3000 image at 0.5 becomes 2000x1500. The call returns False when
    ''' the source is missing or when no target file exists afterwards.
    ''' </summary>
    Private Function ResampleJPG(sSource As String, sTarget As String, dRatio As Double) As Boolean

        If File.Exists(sSource) = False Then Return False
        ' The target folder is created and any old target removed first, so the later existence
        ' check reflects only this save.
        Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
        pelritoUtils.DeleteFile(sTarget)
        Dim myBitmap As New Bitmap(sSource)
        Dim resized As New Bitmap(myBitmap, New Size(CInt(myBitmap.Width * dRatio), CInt(myBitmap.Height * dRatio)))
        Dim myImageCodecInfo As ImageCodecInfo
        Dim myEncoder As System.Drawing.Imaging.Encoder
        Dim myEncoderParameters As EncoderParameters
        myImageCodecInfo = GetEncoder(ImageFormat.Jpeg)
        myEncoder = System.Drawing.Imaging.Encoder.Quality
        myEncoderParameters = New EncoderParameters(1)
        Dim myEncoderParameter As New EncoderParameter(myEncoder, 50L)
        myEncoderParameters.Param(0) = myEncoderParameter
        resized.Save(Path.GetFullPath(sTarget), myImageCodecInfo, myEncoderParameters)
        resized.Dispose()
        ' Disposing the source bitmap releases the file handle that Bitmap keeps on the source
        ' file. Callers such as ResizeAndUpload depend on this to delete or reuse that file
        ' afterwards.
        myBitmap.Dispose()
        resized = Nothing
        myBitmap = Nothing

        If File.Exists(sTarget) = False Then
            Return False
        End If
        System.GC.Collect()
        Return True

    End Function

    Private Sub LinkLabel7_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel7.LinkClicked
        ' An empty answer to any prompt, including Cancel, stops before any folder is created or
        ' any file is touched.
        Dim sSource As String = InputBox("Select BMP Folder", "K-Console")
        If sSource = "" Then Exit Sub
        Dim sJPGFolder As String = InputBox("Select target JPG Folder", "K-Console")
        If sJPGFolder = "" Then Exit Sub
        Dim sratio As String = InputBox("Resize Factor", "K-Console", "1")
        If sratio = "" Then Exit Sub
        Dim sDelete As String = InputBox("Delete After Convert", "K-Console", "YES")
        If sDelete = "" Then Exit Sub

        Directory.CreateDirectory(sJPGFolder)
        Dim sFiles As String()
        sFiles = Directory.GetFiles(sSource, "*.*")
        For Each s As String In sFiles
            ' The extension is compared in upper case, so .jpg and .Bmp files are also picked up;
            ' all other files are ignored.
            Dim sext As String = Path.GetExtension(s).ToUpper
            If sext = ".JPG" Or sext = ".BMP" Then
                Dim sTarget As String = sJPGFolder & "\" & Path.GetFileName(s)
                sTarget = Path.ChangeExtension(sTarget, ".JPG")
                ' Files whose JPG target already exists are skipped, so a rerun resumes where an
                ' earlier run stopped and leaves those sources undeleted.
                If File.Exists(sTarget) = False Then
                    ResampleJPG(s, sTarget, ToDouble(sratio))
                    ' Only the exact answer YES deletes the source; yes or Y keeps it.
                    If sDelete = "YES" Then DeleteFile(s)
                End If
            End If

        Next


    End Sub

    ''' <summary>
    ''' Picks the road line whose geometry passes closest to the given point, measured sideways from
    ''' the line. A road counts only if the point's chainage falls between 0 and the road's total
    ''' length. Distances of 100 or more are never accepted, and ties keep the earlier road because
    ''' the comparison is strict. Returns an empty string when no road qualifies.
    ''' </summary>
    Private Function FindBestRoadMatch(sMXGeom As String, sSourceRoads As String()) As String


        Dim sBest As String = ""

        Dim P1 As New pelritoMaths.dPT3d(sMXGeom)

        Dim dEnv As Double = 10
        Dim dBestDist As Double = 100
        For Each sRoad As String In sSourceRoads
            Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sRoad)
            If sGeom <> "" Then
                Dim xNodes As New List(Of pelritoMaths.dPT3d)
                pelritoMaths.WKTtoPTS(sGeom, xNodes)
                Dim r As pelritoMaths.dRECT3d = pelritoMaths.GetNodeListRectangle(xNodes)
                ' The road's bounding box is grown by 10 on every side. Roads whose box does not
                ' contain the point are rejected before the costlier chainage calculation.
                r.pLL.X -= dEnv
                r.pLL.Y -= dEnv
                r.pUR.X += dEnv
                r.pUR.Y += dEnv
                If pelritoMaths.is_between(P1, r.pLL, r.pUR) Then
                    Dim dChainageDownLine As Double = -9999
                    Dim dDistorDefAxis As Double = 9999
                    If pelritoMaths.CalcChainageDownLine(xNodes, P1, dChainageDownLine, dDistorDefAxis) Then
                        Dim dTotal As Double = pelritoMaths.CalcTotalLength(xNodes, False)
                        If dChainageDownLine >= 0 And dChainageDownLine <= dTotal Then
                            If Math.Abs(dDistorDefAxis) < dBestDist Then
                                dBestDist = Math.Abs(dDistorDefAxis)
                                sBest = sRoad
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Return sBest
    End Function

    ''' <summary>
    ''' Writes PanoramaPlus.JFL beside the panorama file with every panorama line in its original
    ''' order. Lines with a matching road get MXWard, MXRoadName, MXUSRN and CloudID copied from
    ''' that road's named fields; all other lines are written unchanged. Returns -1 if either input
    ''' file is missing.
    ''' </summary>
    Private Function IntegrateClosestRoadName(sPanoFullJFL As String, sSourceFullJFL As String, sWardName As String, sRoadName As String, sRoadUSRN As String, sCloudID As String) As Integer
        If File.Exists(sPanoFullJFL) = False Then Return -1
        If File.Exists(sSourceFullJFL) = False Then Return -1
        Dim sTarget As String = Path.GetDirectoryName(sPanoFullJFL) & "\PanoramaPlus.JFL"
        Dim sPanos As String() = File.ReadAllLines(sPanoFullJFL)
        Dim sSourceRoads As String() = File.ReadAllLines(sSourceFullJFL)
        ' The output file is overwritten on each run, not appended to.
        Dim sw As New StreamWriter(sTarget)
        For Each sPano As String In sPanos
            Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sPano)
            If sGeom <> "" Then
                Dim sClosestRoad As String = FindBestRoadMatch(sGeom, sSourceRoads)
                If sClosestRoad <> "" Then
                    Dim sWard As String = pelritoUtils.ExtractJSONfield(sWardName, sClosestRoad)
                    Dim sRoad As String = pelritoUtils.ExtractJSONfield(sRoadName, sClosestRoad)
                    Dim sUSRN As String = pelritoUtils.ExtractJSONfield(sRoadUSRN, sClosestRoad)
                    Dim sCid As String = pelritoUtils.ExtractJSONfield(sCloudID, sClosestRoad)
                    ' A road without the cloud id field still gets CloudID set, using -1.
                    If sCid = "" Then
                        sCid = "-1"
                    End If
                    sPano = pelritoUtils.ReplaceJSONfield("MXWard", sWard, sPano)
                    sPano = pelritoUtils.ReplaceJSONfield("MXRoadName", sRoad, sPano)
                    sPano = pelritoUtils.ReplaceJSONfield("MXUSRN", sUSRN, sPano)
                    sPano = pelritoUtils.ReplaceJSONfield("CloudID", sCid, sPano)
                End If

            End If
            sw.WriteLine(sPano)

        Next
        sw.Close()
    End Function

    Private Sub LinkLabel8_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel8.LinkClicked
        Dim sCompany As String = InputBox("Company", , "valmenia")
        If sCompany = "" Then Exit Sub
        Dim sRootFolder As String = InputBox("RootFolder", , "D:\k-servicesfolders")
        If sRootFolder = "" Then Exit Sub
        Dim sPanoJFL As String = InputBox("Pano JFL", , "panorama1.JFL")
        If sPanoJFL = "" Then Exit Sub
        Dim sSourceRoadJFL As String = InputBox("Source Geometry JFL", , "Lidar_Street.JFL")
        If sSourceRoadJFL = "" Then Exit Sub
        ' The comma list is taken by position: first the ward field, then the road name, USRN and
        ' cloud id fields. The input file paths are then built under root\company\Panos and
        ' root\company\Source.
        Dim sFields As String = InputBox("Ward/Name/USRN  field names", , "WARD,ROAD_NAME,USRN,CLOUDID")
        If sFields = "" Then Exit Sub
        Dim sW As String = getCSVField(0, sFields, ",")
        Dim sN As String = getCSVField(1, sFields, ",")
        Dim sU As String = getCSVField(2, sFields, ",")
        Dim sC As String = getCSVField(3, sFields, ",")

        Dim sPanoPath = sRootFolder & "\" & sCompany & "\Panos\" & sPanoJFL
        Dim sGeomPath = sRootFolder & "\" & sCompany & "\Source\" & sSourceRoadJFL
        IntegrateClosestRoadName(sPanoPath, sGeomPath, sW, sN, sU, sC)
        MessageBox.Show("Done")

    End Sub

    ''' <summary>
    ''' Splits a file into numbered parts of iLen lines each, next to the original, and then deletes
    ''' the original. For example, 25 lines with iLen 10 give name_00001, name_00002 and name_00003
    ''' holding 10, 10 and 5 lines. A part file is created only when a line is written, so an exact
    ''' multiple leaves no empty trailing part.
    ''' </summary>
    Private Sub SplitJFL(sJFL As String, iLen As Integer)

        Dim sLines As String() = File.ReadAllLines(sJFL)
        Dim sFolder As String = Path.GetDirectoryName(sJFL)
        Dim sName As String = Path.GetFileNameWithoutExtension(sJFL)
        Dim iFileNum As Integer = 1
        Dim iLinsing As Integer = 0
        Dim sNewFile As String = ""
        sNewFile = sFolder & "\" & sName & "_" & iFileNum.ToString("00000") & ".JFL"
        For Each sl As String In sLines
            ' Lines are appended, so a part file that already exists under the same name keeps its
            ' earlier content.
            File.AppendAllText(sNewFile, sl & Environment.NewLine)
            ' The counter is advanced after the write, and a part is closed once it holds iLen
            ' lines.
            iLinsing += 1
            ' With iLen of zero or less this test is always true, so each line goes to its own
            ' part.
            If iLinsing >= iLen Then
                iLinsing = 0
                iFileNum += 1
                sNewFile = sFolder & "\" & sName & "_" & iFileNum.ToString("00000") & ".JFL"
            End If
        Next
        pelritoUtils.DeleteFile(sJFL)
    End Sub

    Private Sub SplitJFLSs(sFolder As String, iLen As Integer)
        Dim sAllJfl As String()
        ' The file list is captured once before any splitting. The new _00001 parts land in the
        ' same folder with the same extension, yet are not split again in this pass.
        sAllJfl = Directory.GetFiles(sFolder, "*.JFL")
        For Each s As String In sAllJfl
            SplitJFL(s, iLen)
        Next


    End Sub

    Private Sub LinkLabel9_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel9.LinkClicked
        Dim sSource As String = InputBox("Select Inbox", "K-Console")
        If sSource = "" Then Exit Sub
        Dim sMaxFileLen As String = InputBox("Select Max file len", "K-Console")
        If sMaxFileLen = "" Then Exit Sub
        SplitJFLSs(sSource, ToInt(sMaxFileLen))
        MessageBox.Show("Done)")
    End Sub

    ''' <summary>
    ''' Interpolates a value from a grid of 4-byte single values read from a fixed binary file.
    ''' Column and row are counted from the grid origin, and the row is then flipped as 375 minus
    ''' row to find the stored position. The two neighbouring values from that stored row and the
    ''' row before it are blended bilinearly.
    ''' </summary>
    Private Function CalcGeodOffset(dLat As Double, dLng As Double) As Double
        Dim sFile As String = "C:\Users\devuser\Documents\Daldarix\Resources\MalinOSGM15.bin"
        Dim Filein As Stream = File.Open(sFile, FileMode.Open, FileAccess.Read)
        Dim reader As New BinaryReader(Filein)

        Dim z As Integer
        Dim b00 As Single
        Dim b10 As Single
        Dim b01 As Single
        Dim b11 As Single

        Dim dLat00 As Double = 51
        Dim dLng00 As Double = -11.5
        Dim lngInc As Double = 0.02
        Dim latInc As Double = 0.0133333333
        Dim colSize As Integer = 326
        ' For the default input 53.3276869482494, -6.37333710648581, col is floor(5.1267 / 0.02) =
        ' 256 and row is floor(2.3277 / 0.0133333333) = 174. That gives htrow 201, z = 201 * 326 +
        ' 256 = 65782, and a seek to byte 263128.
        Dim col As Integer = CInt(Math.Floor((dLng - dLng00) / lngInc))
        Dim row As Integer = CInt(Math.Floor((dLat - dLat00) / latInc))
        Dim htrow As Integer = 375 - row
        z = htrow * colSize + col
        reader.BaseStream.Seek(z * 4, SeekOrigin.Begin)
        b00 = reader.ReadSingle
        b10 = reader.ReadSingle

        ' The stored row before htrow holds the values at row + 1, so b01 and b11 are the upper
        ' corners of the cell.
        z = (htrow - 1) * colSize + col
        reader.BaseStream.Seek(z * 4, SeekOrigin.Begin)
        b01 = reader.ReadSingle
        b11 = reader.ReadSingle

        reader.Close()
        ' The ratios give the point's position inside its cell, from 0 to below 1. They weight
        ' first along longitude within each row pair, then between the two rows by latitude.
        Dim dLngRatio As Double = (dLng - dLng00 - col * lngInc) / lngInc
        Dim dLatRatio As Double = (dLat - dLat00 - row * latInc) / latInc
        Dim value1 As Double = (b00 + (b10 - b00) * dLngRatio)
        Dim value2 As Double = (b01 + (b11 - b01) * dLngRatio)
        Return value1 + (value2 - value1) * dLatRatio
    End Function

    Private Sub LinkLabel10_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel10.LinkClicked
        Dim sLocation As String = InputBox("Enter Lat,Lng", "Console", "53.3276869482494,-6.37333710648581")

        ' The input must be two comma-separated numbers, latitude first; the result is shown to
        ' three decimals.
        MessageBox.Show(CalcGeodOffset(getCSVFieldN(0, sLocation, ","), getCSVFieldN(1, sLocation, ",")).ToString("0.000"))
    End Sub

    Private Function UploadToKstore(sJPG As String) As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Halves the dimensions of each JPG over 1,000,000 bytes in place, then offers every JPG in
    ''' the folder to UploadToKstore. A file is deleted only when that call reports success.
    ''' </summary>
    Private Sub ResizeAndUpload(sFolder As String, sCompany As String)
        Dim sfiles As String()
        sfiles = Directory.GetFiles(sFolder, "*.JPG")
        For Each f As String In sfiles
            Dim ileng As Long = GetFileLength(f)
            If ileng > 1000000 Then
                ' rename file to tmp
                Dim sTmp As String = Path.ChangeExtension(f, ".TMP")
                ' Renaming to .TMP frees the original name, so ResampleJPG can write the smaller
                ' image under it; the temporary copy is then removed.
                RenameFile(f, sTmp)
                ResampleJPG(sTmp, f, 0.5)
                DeleteFile(sTmp)
            End If
            If UploadToKstore(f) Then
                DeleteFile(f)
            End If

        Next
    End Sub

    Private Sub LinkLabel11_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel11.LinkClicked
        Dim sFolder As String = InputBox("JPG Folder", , "D:\My MX Exports\Valrano\Session 1")
        Dim sCompany As String = InputBox("Company", , "Valrano")
        If sFolder = "" Then Exit Sub

        ResizeAndUpload(sFolder, sCompany)
    End Sub

    Private Sub frmExtras_Load(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Merges consecutive tab-separated rows that share the same first field into one output row.
    ''' The output is written as name-merged.CSV next to the input. The first input line is dropped
    ''' and replaced by the text of header.txt from the same folder. Rows group only while they are
    ''' adjacent, so the input must be sorted by that first field. Returns the largest number of
    ''' extra rows folded into any one group.
    ''' </summary>
    Private Function BridgeWorkRejog(sCSV As String) As Integer
        Dim asFile As String() = File.ReadAllLines(sCSV)
        Dim sLastLine As String = ""
        Dim sNewFile = Path.GetDirectoryName(sCSV) & "\" & Path.GetFileNameWithoutExtension(sCSV) & "-merged.CSV"
        Dim sHeader As String = Path.GetDirectoryName(sCSV) & "\header.txt"
        Dim sHeaderData As String = File.ReadAllText(sHeader)
        Dim sLastBridgeId As String = ""
        Dim sNewLine As String = ""
        Dim iMaxExcess As Integer = 0
        Dim iExcessthis As Integer = 0
        For Each s As String In asFile
            ' The header text is placed directly before the first merged row, so any line break
            ' after it must come from header.txt itself.
            If sLastLine = "" Then
                sLastLine = sHeaderData
            Else
                Dim sThisBridgeId As String = getCSVField(0, s, vbTab)
                If sLastBridgeId = sThisBridgeId Then
                    Dim iSeconMeas As Integer = 2
                    Dim iPerMeas As Integer = 3
                    Dim iWorkContractor As Integer = 4
                    Dim iResGen As Integer = 5
                    Dim iActivity As Integer = 6
                    Dim iLoc As Integer = 7
                    Dim iWorkDate As Integer = 11
                    Dim sfield As String = getCSVField(iSeconMeas, s, vbTab)
                    Debug.Print(sfield)
                    sfield = getCSVField(iPerMeas, s, vbTab)
                    Debug.Print(sfield)
                    ' Each extra row in a group adds seven fields to the group's row: columns 2 to
                    ' 7 and column 11. For example, ids A, A, B give an A row with one extra block
                    ' of seven fields, so the result is 1.
                    sNewLine &= vbTab & getCSVField(iSeconMeas, s, vbTab)
                    sNewLine &= vbTab & getCSVField(iPerMeas, s, vbTab)
                    sNewLine &= vbTab & getCSVField(iWorkContractor, s, vbTab)
                    sNewLine &= vbTab & getCSVField(iResGen, s, vbTab)
                    sNewLine &= vbTab & getCSVField(iActivity, s, vbTab)
                    sNewLine &= vbTab & getCSVField(iLoc, s, vbTab)
                    sNewLine &= vbTab & getCSVField(iWorkDate, s, vbTab)
                    iExcessthis += 1
                Else
                    If sLastBridgeId <> "" Then
                        sLastLine &= sNewLine & Environment.NewLine
                    End If


                    ' A new group starts with its id followed by a tab and then the whole original
                    ' row, so the id appears twice at the front.
                    sNewLine = getCSVField(0, s, vbTab) & vbTab & s

                    ' The count for the group just finished is compared before it is reset for the
                    ' new group.
                    If iExcessthis > iMaxExcess Then
                        iMaxExcess = iExcessthis
                    End If
                    iExcessthis = 0
                End If
                sLastBridgeId = sThisBridgeId
            End If
        Next
        ' The last group has no following id to trigger its write, so it is written and
        ' counted here.
        If sNewLine <> "" Then
            sLastLine &= sNewLine & Environment.NewLine
        End If
        If iExcessthis > iMaxExcess Then iMaxExcess = iExcessthis

        WriteCompleteFile(sNewFile, sLastLine)

        Return iMaxExcess


    End Function

    Private Sub LinkLabel12_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel12.LinkClicked
        Dim sSource As String = InputBox("CSV", , "C:\rubbish\brarorex\TotalWork.csv")
        If sSource = "" Then Exit Sub
        Dim iExcess As Integer = BridgeWorkRejog(sSource)
        MessageBox.Show("DONE! MaxJoins " & iExcess)
    End Sub

    ''' <summary>
    ''' Shows a message only when the string's UTF-8 byte count differs from its character count,
    ''' which happens once any character is outside ASCII. For example, 2m2 is 3 bytes for 3
    ''' characters, while 2m² is 4 bytes for 3 characters because ² takes two bytes.
    ''' </summary>
    Private Sub AsciiTest(sString As String)
        Dim iMbytes As Integer = System.Text.Encoding.UTF8.GetByteCount(sString)
        If iMbytes = sString.Length Then

            Exit Sub
        Else
            MessageBox.Show("String len" & sString.Length & "memspace:" & iMbytes)
        End If



    End Sub

    Private Sub LinkLabel13_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel13.LinkClicked
        AsciiTest("2m2")
        AsciiTest("2m²")
    End Sub

    ''' <summary>
    ''' Joins iNum copies of the section, replacing every XXX in copy i with i, and ends each copy
    ''' with a line break. For example, id:XXX with 3 gives id:1, id:2 and id:3 on separate lines. A
    ''' count of 0 or less returns an empty string.
    ''' </summary>
    Private Function DuplicateJSNSection(sSection As String, iNum As Integer) As String
        Dim sJSON As String = ""
        For i As Integer = 1 To iNum
            Dim sEntry As String = sSection.Replace("XXX", i.ToString)
            sJSON &= sEntry & Environment.NewLine
        Next
        Return sJSON
    End Function

    Private Sub LinkLabel14_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel14.LinkClicked
        Dim sNumSections As String = InputBox("Number of Sections to create")
        If sNumSections = "" Then Exit Sub
        Me.txtMultiple.Text = DuplicateJSNSection(Me.txtSingle.Text, ToInt(sNumSections))
    End Sub

    Private Sub LinkLabel15_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel15.LinkClicked
        Dim x As String = InputBox("X,Y", ,
         "506963.406,176479.579,0.000")
        If x = "" Then Exit Sub
        ' Only the first two comma fields are used; a third value such as the default height is
        ' read by neither line.
        Dim dx As Double = getCSVFieldN(0, x, ",")
        Dim dy As Double = getCSVFieldN(1, x, ",")


        Const m_sRot As Double = 0.99974045
        Const m_dOX As Double = 507531.805
        Const m_dOY As Double = 175762.412
        Const m_drot As Double = 5437.53
        Const m_dDratX As Double = -500196.995
        Const m_dDratY As Double = -170124.989

        ' The rotation constant is in seconds of arc: 5437.53 / 3600 is about 1.5104 degrees,
        ' converted to radians before the sine and cosine are taken.
        Dim dAngR As Double = pelritoMaths.asRads(m_drot / 3600.0)

        Dim sA As Double = m_sRot * Math.Sin(dAngR)
        Dim sC As Double = m_sRot * Math.Cos(dAngR)

        ' The point is moved relative to a fixed origin, rotated and scaled there, shifted, and
        ' finally moved back. For the default input the relative offsets are -568.399 and 717.167.
        Dim gridx As Double = dx - m_dOX
        Dim gridy As Double = dy - m_dOY
        Dim x1 As Double = (gridx * sC) + (gridy * sA)
        Dim y1 As Double = (gridy * sC) - (gridx * sA)


        x1 = (x1 + m_dDratX)
        y1 = (y1 + m_dDratY)

        x1 = x1 + m_dOX
        y1 = y1 + m_dOY

        MessageBox.Show(x1 & "," & y1)

    End Sub

    ''' <summary>
    ''' Rewrites one JFL file and keeps only three kinds of line. Lines containing {Name are copied
    ''' unchanged. Fields lines are turned into W lines. Existing W lines are kept with cleaned
    ''' geometry. Every other line is dropped. In both geometry cases, vertices with Z equal to 0
    ''' are removed, and a feature with fewer than two remaining vertices is dropped.
    ''' </summary>
    Private Sub ReprocessSingleW(sJFL As String, sNewJFL As String)
        Dim sLines As String() = File.ReadAllLines(sJFL)
        Dim sw As New StreamWriter(sNewJFL)
        For Each s As String In sLines
            If s.Contains("{Name") Then
                sw.WriteLine(s)
            ElseIf ExtractJSONfield("_CLASS", s) = "Fields" Then
                Dim xAllPts As New List(Of pelritoMaths.dPT3d)
                pelritoMaths.WKTtoPTS(ExtractJSONfield("_GEOM", s), xAllPts)
                Dim xReal As New List(Of pelritoMaths.dPT3d)
                For Each p As pelritoMaths.dPT3d In xAllPts
                    If p.Z <> 0 Then xReal.Add(p)
                Next
                If xReal.Count > 1 Then
                    ' A converted field takes its ID from _FOID and its DATE from _EDITTED, read
                    ' from the line as it stands after the class and geometry updates.
                    s = pelritoUtils.ReplaceJSONfield("_CLASS", "W", s)
                    s = pelritoUtils.ReplaceJSONfield("_GEOM", pelritoMaths.PolyLinetoWKT(xReal, False), s)
                    s = pelritoUtils.ReplaceJSONfield("ID", pelritoUtils.ExtractJSONfield("_FOID", s), s)
                    s = pelritoUtils.ReplaceJSONfield("DATE", pelritoUtils.ExtractJSONfield("_EDITTED", s), s)
                    sw.WriteLine(s)
                End If

            ElseIf ExtractJSONfield("_CLASS", s) = "W" Then
                Dim xAllPts2 As New List(Of pelritoMaths.dPT3d)
                pelritoMaths.WKTtoPTS(ExtractJSONfield("_GEOM", s), xAllPts2)
                Dim xReal2 As New List(Of pelritoMaths.dPT3d)
                For Each p As pelritoMaths.dPT3d In xAllPts2
                    If p.Z <> 0 Then xReal2.Add(p)
                Next
                If xReal2.Count > 1 Then
                    s = pelritoUtils.ReplaceJSONfield("_GEOM", pelritoMaths.PolyLinetoWKT(xReal2, False), s)

                    sw.WriteLine(s)
                End If

            End If
        Next
        sw.Close()
    End Sub

    ''' <summary>
    ''' Each output keeps its source file name and goes into sTarget. StreamWriter does not create
    ''' folders, so the target folder must already exist.
    ''' </summary>
    Private Sub ReprocessWs(sSource As String, sTarget As String)
        Dim sJFLs As String() = Directory.GetFiles(sSource, "*.JFL")
        For Each s As String In sJFLs
            Dim sNewfile As String = sTarget & "\" & Path.GetFileName(s)
            ReprocessSingleW(s, sNewfile)
        Next
    End Sub

    Private Sub LinkLabel16_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel16.LinkClicked
        Dim sSource As String = InputBox("Source", , "D:\rubbish\CountrySideServices\rescue25nov")
        Dim sTarget As String = InputBox("Source", , "D:\rubbish\CountrySideServices\rescue25nov\Mod")

        If sSource = "" Or sTarget = "" Then Exit Sub
        ReprocessWs(sSource, sTarget)
        MessageBox.Show("done")

    End Sub

    ''' <summary>
    ''' Finds the single Fields polygon that contains the mean of the geometry's vertices and
    ''' returns its _FOID. An empty string is returned when the geometry has no vertices, when no
    ''' polygon contains the point, or when more than one does.
    ''' </summary>
    Private Function FindFieldID(sGEOM As String, sLines As List(Of String)) As String
        Dim p1 As New List(Of pelritoMaths.dPT3d)
        pelritoMaths.WKTtoPTS(sGEOM, p1)
        If p1.Count = 0 Then Return ""
        Dim sSum As New pelritoMaths.dPT3d
        For Each p As pelritoMaths.dPT3d In p1
            sSum.X += p.X
            sSum.Y += p.Y
            sSum.Z += p.Z
        Next
        ' The centre is the plain average of the vertices, not an area centroid, so uneven vertex
        ' spacing pulls it toward the denser side.
        Dim sCentroid As New pelritoMaths.dPT3d(sSum.X / p1.Count, sSum.Y / p1.Count, sSum.Z / p1.Count)
        Dim sFDline As String = ""
        Dim iNum As Integer = 0
        For Each s As String In sLines
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", s)
            If sClass = "Fields" Then
                Dim sGeomF As String = pelritoUtils.ExtractJSONfield("_GEOM", s)
                Dim xPCH As New List(Of pelritoMaths.dPT3d)
                pelritoMaths.WKTtoPTS(sGeomF, xPCH)
                If pelritoMaths.PointInActualPolygon(sCentroid, xPCH) Then
                    sFDline = s
                    iNum += 1
                End If
            End If
        Next
        If iNum = 0 Then Return ""
        ' Overlapping polygons are treated as ambiguous, and no id is returned for them.
        If iNum > 1 Then
            Return ""
        End If
        Return pelritoUtils.ExtractJSONfield("_FOID", sFDline)
    End Function

    ''' <summary>
    ''' Writes only those W lines whose ID differs from the _FOID of the field that contains them.
    ''' Unchanged lines and all other classes are left out of the output. Each W line scans the
    ''' whole list again through FindFieldID, so the run time grows with the square of the line
    ''' count.
    ''' </summary>
    Private Sub ReSetFieldID(sSource As String, sTarget As String)
        Dim s1 As List(Of String) = pelritoUtils.ReadAllLines(sSource)
        Dim sw As New StreamWriter(sTarget)
        Dim i As Integer = 0
        For Each s As String In s1
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", s)
            If sClass = "W" Then
                Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", s)
                Dim sfoid As String = FindFieldID(sGeom, s1)
                Dim scurrent As String = pelritoUtils.ExtractJSONfield("ID", s)
                If sfoid <> "" And scurrent <> sfoid Then
                    ' The old value is kept by renaming the ,ID: key to OLDID before ID is set to
                    ' the found field id.
                    Dim sNEwLi As String = s.Replace(",ID:", ",OLDID:")
                    sNEwLi = pelritoUtils.ReplaceJSONfield("ID", sfoid, sNEwLi)
                    sw.WriteLine(sNEwLi)
                End If

            End If
            i += 1
            Debug.Print(i.ToString)
        Next
        sw.Close()
    End Sub

    Private Sub LinkLabel17_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel17.LinkClicked
        Dim sSource As String = InputBox("Source", , "D:\rubbish\CountrySideServices\BigRescue\IISGEN.JFL")
        Dim sTarget As String = InputBox("Source", , "D:\rubbish\CountrySideServices\BigRescue\NeedFix.JFL")

        If sSource = "" Or sTarget = "" Then Exit Sub
        ReSetFieldID(sSource, sTarget)
        MessageBox.Show("done")

    End Sub
End Class
