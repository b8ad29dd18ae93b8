Option Strict Off
Imports clsReportMapWrapper
Imports Spire.Doc
Imports Spire.Doc.Documents
Imports Spire.Doc.Fields
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports Ionic.Zip
''' <summary>
''' Is just a wrapper to all the ICE components that had to be placed in VB for SPIRE
''' TO be used as a DLL and as part of other VB applications
''' </summary>
''' <remarks>
''' EXAMPLE:
'''   Dim xlss As New clsJFLtoIceDOCX
'''   xlss.ConvertJFLtoDOCX(tJFL.Text, tDOCX.Text)
'''   
''' 'advanced methods
'''   xlss.GenerateDOCX(tTemplateDOCX.Text, "c:\temp.docx")
'''   xlss.ProduceTitleBlock(tFinalDOCX.Text)
'''</remarks>

Public Class clsJFLtoIceDOCX

  ''' <summary>
  ''' Fills Word templates with values from JFL files, read here one JSON record per line, using
  ''' Spire.Doc, and can merge, zip or convert the results. ConvertJFLtoDOCX reads each record,
  ''' picks a template by its _CLASS, works out the output folder and file name, and hands the
  ''' record to ConvertSingleLineJSONtoDOCX. That method sends every paragraph holding "{" to
  ''' UpDateParagraphText, which swaps in field values, computed values or pictures that are cached,
  ''' downloaded, rendered by a map tool or asked for through eRequestMap. The private fields are
  ''' shared state: ConvertJFLtoDOCX sets the company, project, export folder and post-code finder,
  ''' and the placeholder helpers read them, so those helpers rely on that method having run first.
  ''' A separate hazard path builds CSV files, fills numbered tables with ConvertTabletoDOCX,
  ''' removes empty tables and sections from the highest index down, fills the header and converts
  ''' the result to PDF.
  ''' </summary>
  Event eRequestMap(ByVal sGEOM As String, ByVal iScale As Integer, ByVal sJPG As String)
  ''' <summary>
  ''' Shared by every record in a conversion: ConvertJFLtoDOCX calls ReadJPGOptions on it for each
  ''' record's export folder, and CopyAnyPhotos later uses it for JPG paths.
  ''' </summary>
  Dim _myExportHelper As New ExportHelper
  ''' <summary>
  ''' Created only when ConvertJFLtoDOCX finds a post-code folder; while it is Nothing, a {POSTCODE}
  ''' placeholder resolves to an empty string.
  ''' </summary>
  Dim _myPostCoder As pelrito.clsPostCodeFinder
  Dim _sSource As String = "" 'point to orignal source file
  ''' <summary>
  ''' Set only after all records of a ConvertJFLtoDOCX run are written, when line walking is on.
  ''' From then on, {FOID} placeholders in this instance resolve to the third dash-separated part of
  ''' _FOID.
  ''' </summary>
  Dim _gLineWalking As Boolean = False
  ''' <summary>
  ''' Comes from the PROJECT field of a job header line (a record with no _CLASS). FindDOCXTemplate
  ''' searches this project's template folder first, so the header line must come before the records
  ''' it should affect.
  ''' </summary>
  Dim _sProject As String = ""
  ''' <summary>
  ''' The export folder of the record in progress, set per line; {IMAGE:LocationMapJPG#n}
  ''' placeholders build their target JPG path inside it.
  ''' </summary>
  Dim _sExportFolder As String = ""
  ''' <summary>
  ''' The JFL that ProduceTitleBlock was given; the ProfileJPG image type draws its profile graph
  ''' from this file.
  ''' </summary>
  Dim _SourceJFL As String = ""
  ''' <summary>
  ''' Turned on by the DOCXWARNOVERWRITE setting. When on, ConvertJFLtoDOCX asks before overwriting
  ''' a report and before compiling the master document, and it keeps the individual reports.
  ''' </summary>
  Dim _bAllowUserInteact As Boolean = False
  ''' <summary>
  ''' Set from the JFL at the start of ConvertJFLtoDOCX; GetWebConfigSetting builds the per-company
  ''' config path from it, so carto keys can only be looked up after that.
  ''' </summary>
  Dim _sCompany As String = ""
  ''' <summary>
  ''' The portal user name that DropNotificationFile puts at the start of each notification file
  ''' name; if it is empty, no notifications are written.
  ''' </summary>
  Dim _sFeedbackUser As String = ""
  Dim _bGenPDF As Boolean = False
  ''' <summary>
  ''' Reads the portal user once, when the instance is built; later changes to the PORTALUSER
  ''' setting are not seen by this instance.
  ''' </summary>
  Public Sub New()
    _sFeedbackUser = GetConfigSetting("PORTALUSER")
  End Sub
  ''' <summary>
  ''' Gives one coordinate of a POINT geometry as text with three decimals (for example 451234.5
  ''' becomes "451234.500"). Any other geometry type, or a field name other than X, Y or Z, gives an
  ''' empty string.
  ''' </summary>
  Private Shared Function GetFromGeomtry(ByVal sFieldName As String, ByVal sGEOM As String)
    Dim PT As New dPT3d
    If sGEOM.StartsWith("POINT") Then
      PT = WKTtoPT(sGEOM)
      If sFieldName = "X" Then Return PT.X.ToString("0.000")
      If sFieldName = "Y" Then Return PT.Y.ToString("0.000")
      If sFieldName = "Z" Then Return PT.Z.ToString("0.000")
    End If
    Return ""
  End Function
  ''' <summary>
  ''' Parses the geometry as a single point and passes its X and Y to the post-code finder. Without
  ''' a finder it returns an empty string instead of failing.
  ''' </summary>
  Private Function LookUpPostcode(ByVal sGEOM As String) As String
    If _myPostCoder Is Nothing Then Return ""
    Dim POS As dPT3d = WKTtoPT(sGEOM)
    Return _myPostCoder.FindPostCode(POS.X, POS.Y)
  End Function
  ''' <summary>
  ''' Reads the whole file into memory before decoding it, so the file on disk is not held open by
  ''' the image. Because of this, ResampleJPG and CreateLocalImage can delete or replace the source
  ''' file while the bitmap is still in use.
  ''' </summary>
  Private Function LoadImageFromFileNoLocking(ByVal path As String) As System.Drawing.Image
    Dim bytes = File.ReadAllBytes(path)
    ' The memory stream stays open, as the image reads from it while it lives.
    Dim ms = New MemoryStream(bytes)

    Dim img = System.Drawing.Image.FromStream(ms)
    Return img

  End Function
  ''' <summary>
  ''' Goes through the installed image decoders and returns the first one whose FormatID matches the
  ''' format's Guid. It returns Nothing when there is no match, and the JPEG save in ResampleJPG
  ''' passes that result straight on.
  ''' </summary>
  Private Function GetEncoder(ByVal format As System.Drawing.Imaging.ImageFormat) As System.Drawing.Imaging.ImageCodecInfo
    Dim codecs As System.Drawing.Imaging.ImageCodecInfo() = System.Drawing.Imaging.ImageCodecInfo.GetImageDecoders()
    Dim codec As System.Drawing.Imaging.ImageCodecInfo
    For Each codec In codecs
      If codec.FormatID = format.Guid Then
        Return codec
      End If
    Next
    Return Nothing
  End Function
  ''' <summary>
  ''' Scales an image to the given width and keeps its aspect ratio: a 4000x3000 source with
  ''' iNewWidth 800 gives ratio 0.2 and an 800x600 JPEG. It returns False when the source is missing
  ''' or no target file exists after the save.
  ''' </summary>
  Private Function ResampleJPG(ByVal sSource As String, ByVal sTarget As String, ByVal iNewWidth As Integer) As Boolean
    If Not File.Exists(sSource) Then Return False
    ' Creates the target folder and removes any old target first, so a stale file cannot make the
    ' existence check at the end look like success.
    Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
    DeleteFile(sTarget)
    Dim bmp As Bitmap = LoadImageFromFileNoLocking(sSource)
    Dim ratio As Double = CDbl(iNewWidth) / CDbl(bmp.Width)
    Dim bmpMin As New Bitmap(bmp, New Size(CInt(bmp.Width * ratio), CInt(bmp.Height * ratio)))
    Dim jgpEncoder As System.Drawing.Imaging.ImageCodecInfo = GetEncoder(System.Drawing.Imaging.ImageFormat.Jpeg)
    Dim myEncoder As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Quality
    Dim myEncoderParameters As New System.Drawing.Imaging.EncoderParameters(1)
    ' Sets JPEG quality to 50 on the encoder's 0–100 scale, which keeps the images that are put
    ' into reports small.
    Dim myEncoderParameter As New System.Drawing.Imaging.EncoderParameter(myEncoder, 50L)
    myEncoderParameters.Param(0) = myEncoderParameter
    bmpMin.Save(Path.GetFullPath(sTarget), jgpEncoder, myEncoderParameters)
    bmpMin.Dispose()
    bmp.Dispose()
    bmpMin = Nothing
    bmp = Nothing
    If Not File.Exists(sTarget) Then Return False
    GC.Collect()

    Return True
  End Function
  ''' <summary>
  ''' Returns a path to a usable local copy of an image, or an empty string. It checks in this
  ''' order: an existing "small-" resized copy (only when resizing is asked for), the full local
  ''' file, then a download from the remote library. After a download with resizing, only the small
  ''' copy is kept.
  ''' </summary>
  Private Function CreateLocalImage(ByVal sRemoteImageLibrary As String, ByVal sLocalJPG As String, ByVal iResizedWidth As Integer) As String
    Dim sSmaleVer As String = Path.GetDirectoryName(sLocalJPG) & "\small-" & Path.GetFileName(sLocalJPG)
    logtofile("DOCX Insert:" & sSmaleVer)
    ' With iResizedWidth 800 and a local "C:\lib\a.JPG", an existing "C:\lib\small-a.JPG" is
    ' returned at once and no download happens.
    If iResizedWidth > 0 Then
      If File.Exists(sSmaleVer) Then Return sSmaleVer
    End If
    If File.Exists(sLocalJPG) Then Return sLocalJPG
    If sRemoteImageLibrary = "" Then Return ""
    Directory.CreateDirectory(Path.GetDirectoryName(sLocalJPG))
    Dim sHTTPS As String = sRemoteImageLibrary & "/" & Path.GetFileName(sLocalJPG)
    logtofile("DOCX HTTPS:" & sHTTPS)
    Dim myClient As New WebClient
    Try
      ' Forces TLS 1.2 for the whole process before downloading; this setting applies to every
      ' later WebClient request in the application too.
      System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
      myClient.DownloadFile(sHTTPS, sLocalJPG)
    Catch ex As Exception
      logtofile("DOCX HTTPS ERR:" & ex.Message)
      ' A failed download can leave a partial file, so the file is deleted; the existence check
      ' that follows then returns an empty string.
      DeleteFile(sLocalJPG)
    End Try
    If Not File.Exists(sLocalJPG) Then Return ""
    ' After the download, the full-size image is resampled to the small copy and then deleted. If
    ' the resample produced nothing, the full-size path is returned, even though that file has
    ' just been deleted.
    If iResizedWidth > 0 Then
      ResampleJPG(sLocalJPG, sSmaleVer, iResizedWidth)
      DeleteFile(sLocalJPG)
      If File.Exists(sSmaleVer) Then Return sSmaleVer
    End If
    Return sLocalJPG
  End Function
  ''' <summary>
  ''' Looks up a setting in the company's K-Config.txt and returns an empty string when the file is
  ''' missing. The path depends on _sCompany, so this only finds the right file after
  ''' ConvertJFLtoDOCX has set the company.
  ''' </summary>
  Private Function GetWebConfigSetting(sSetting As String) As String
    'pick up the line, key1 and line work from the config settings which is copied from the DALDARIX WEB portal
    Dim sLocalConfigFile As String = "C:\DaldaRix\Docs\Webdata\" & _sCompany & "\K-Config.txt"
    If Not File.Exists(sLocalConfigFile) Then Return ""
    Return GetSettingEx(sSetting, sLocalConfigFile, -1)
  End Function
  ''' <summary>
  ''' Renders a map picture for a geometry by running an external URL-to-image tool, which writes to
  ''' sJPG. An existing sJPG is reused as it is. A polygon is reduced to its centre and a linestring
  ''' to its midpoint, and the point's Y and X are passed as latitude and longitude.
  ''' </summary>
  Private Sub CreateCartoImageV1(ByVal sJPG As String, ByVal sLatLng As String)
    logtofile("DOCX InsertMap:" & sJPG)
    If File.Exists(sJPG) Then Exit Sub
    'sLatLng = Point lat,lng or POLYGON((x y, x y, ...))
    sLatLng = sLatLng.Replace("((", "(").Replace("))", ")")
    Dim Loc As New dPT3d(sLatLng)
    If sLatLng.StartsWith("POLYGON") Then
      Dim myPTS As New List(Of dPT3d)
      WKTtoPTS(sLatLng, myPTS)
      Loc = PolyCentre(myPTS)
    ElseIf sLatLng.StartsWith("LINESTRING") Then
      Dim myPTS As New List(Of dPT3d)
      WKTtoPTS(sLatLng, myPTS)
      Loc = PolyLineMidPoint(myPTS)
    End If

    ' Looks for the tool in a fixed local folder first and falls back to a StaticCarto folder
    ' under the application path.
    Dim sStaticCartoFolder As String = "C:\DaldaRixLOCAL\StaticCarto"
    If Not Directory.Exists(sStaticCartoFolder) Then
      sStaticCartoFolder = getAppPath() & "\StaticCarto"
    End If
    Dim sCartoApp = sStaticCartoFolder & "\URLToImage.exe"
    Dim sKey1 As String = ""
    Dim sKey2 As String = ""
    Dim sKey3 As String = ""
    Dim sCartoParams As String = ""
    sKey1 = GetConfigSetting("STATICCARTOKEY1")
    sKey2 = GetConfigSetting("STATICCARTOKEY2")
    sKey3 = GetConfigSetting("STATICCARTOKEY3")
    sCartoParams = GetConfigSetting("CARTOREQ")
    Dim sTotalParameters As String = ""
    ' Without a CARTOREQ setting, a default parameter string is built: a map page URL with
    ' latitude and longitude to seven decimals, zoom 20, any configured keys, the output path, and
    ' fixed capture size and delay values.
    If sCartoParams = "" Then
      'old default settings
      sTotalParameters = """url|http://portal.example/dev/showmapimage.html?"
      sTotalParameters &= "lat=" & Loc.Y.ToString("0.0000000") & "&lng=" & Loc.X.ToString("0.0000000")
      sTotalParameters &= "&zoom=20"
      If sKey1 <> "" Then sTotalParameters &= "&key1=" & sKey1
      If sKey2 <> "" Then sTotalParameters &= "&key2=" & sKey2
      If sKey3 <> "" Then sTotalParameters &= "&key3=" & sKey3
      sTotalParameters &= """"
      sTotalParameters &= " ""imagelocation|" & sJPG & """"
      sTotalParameters &= " ""sizex|12"" ""sizey|262"" ""sizewidth|1000"" ""sizeheight|500"" ""delay|10000"""
    Else
      'New command line method
      If sCartoParams.Contains("<KEY1>") Then
        If sKey1 = "" Then sKey1 = GetWebConfigSetting("KEY")
        ' Needing <KEY1> but having no key from either source stops the method, so no image is
        ' made and the paragraph later finds no file and is cleared.
        If sKey1 = "" Then Exit Sub 'error
        If sKey2 = "" Then sKey2 = GetWebConfigSetting("Line Work")
        If sKey3 = "" Then sKey3 = GetWebConfigSetting("Area Work")
        sCartoParams = sCartoParams.Replace("<KEY1>", sKey1)
        sCartoParams = sCartoParams.Replace("<KEY2>", sKey2)
        sCartoParams = sCartoParams.Replace("<KEY3>", sKey3)
      End If
      sTotalParameters = sCartoParams.Replace("''", """")
      sTotalParameters = sTotalParameters.Replace("<LAT>", Loc.Y.ToString("0.0000000")).Replace("<LNG>", Loc.X.ToString("0.0000000"))
      sTotalParameters = sTotalParameters.Replace("<PNG>", sJPG)
    End If

    Dim sCallCMD As String = sCartoApp
    If sCallCMD.Contains(" ") Then sCallCMD = """" & sCallCMD & """"
    logtofile(sCallCMD)
    ' Writes the exact command line to q.bat in the tool folder before running it, so the last
    ' request can be rerun by hand.
    System.IO.File.WriteAllText(sStaticCartoFolder & "\q.bat", sCallCMD & " " & sTotalParameters)
    StartNewApp(sCartoApp, sTotalParameters, True, True, False)
  End Sub
  ''' <summary>
  ''' Writes the record to a temporary QuickMap.JFL and asks MapGenerator for 800x800 map images in
  ''' sExportFolder, with "-" plus the suffix added to their names. The default zoom is 500; a
  ''' suffix such as "ZE250" sets the zoom to 250.
  ''' </summary>
  Private Sub CreateCartoImageV2(ByVal sExportFolder As String, ByVal sJSON As String, ByVal sSuffix As String)
    Dim sLocalTempJFL As String = GetTempFolder() & "\QuickMap.JFL"
    WriteCompleteFile(sLocalTempJFL, sJSON)
    Dim Mgenerator As New MapGenerator
    Mgenerator.SetSetting("ZOOM", "500")
    Mgenerator.SetSetting("SUFFIX", "-" & sSuffix)
    If sSuffix.StartsWith("ZE") Then Mgenerator.SetSetting("ZOOM", CStr(ToInt(sSuffix.Substring(2))))
    Mgenerator.AllMaps(sLocalTempJFL, sExportFolder, 800, 800)
  End Sub
  ''' <summary>
  ''' Resolves the placeholders in one paragraph, in place. An {IMAGE:type:width:resize} paragraph
  ''' is replaced by a picture; any other paragraph has each {key} swapped for a value taken from
  ''' the record's JSON. Callers read the paragraph's Text afterwards; the returned string is not
  ''' used by the methods shown.
  ''' </summary>
  Private Function UpDateParagraphText(ByVal myPara As Paragraph, ByVal sJSON As String) As String
    Dim sNewText As String = Nothing
    Dim sText As String = myPara.Text
    Dim dWidth As Double = 4
    Dim iHeight As Integer = 0
    'if it is a list type, extract the required value.  
    If Not sText.Contains("{") Then Return sText
    Debug.Print(sText)

    Dim sSERVERURL As String = GetConfigSetting("PHOTOONLINEURL")
    Dim sHYPERTarget As String = ""
    Dim bConvertToJPG As Boolean = True
    ' Image paragraphs are split on ":". Field 1 is the image type or JSON field, field 2 the size
    ' and field 3 the resize factor. For example "{IMAGE:Photo1:60:}" reads the file name from
    ' Photo1 and uses size 60.
    If sText.Contains("{IMAGE") Then
      'Resolve the format {IMAGE:sketch:60}
      Dim dWidthCM As Double = 200
      Dim iHeightPoints As Integer = 48
      Dim dResize As Double = 1
      Dim sImageType As String = getCSVField(1, sText, ":").Trim
      ' By default the image type names a JSON field that holds the file name. STCPlan, CartoMap
      ' and CartoMapV2 replace it with a name built from _FOID, and CartoMap and CartoMapV2 also
      ' create that image before it is looked up.
      Dim sFilename As String = ExtractJSONfield(sImageType, sJSON).Trim
      'consider a locations sketch, audio, image, link
      If sImageType = "STCPlan" Then
        'this might need resolving to the latest
        sFilename = ExtractJSONfield("_FOID", sJSON).Trim & "-AutoSketch.PNG"
      End If
      If sImageType = "CartoMap" Then
        'might need to be resolved from shape
        sFilename = ExtractJSONfield("_FOID", sJSON).Trim & "-CartoMap.PNG"
        'dig up lat long calc image here create a static URL
        'can create this image now
        Dim SGEOM As String = ExtractJSONfield("llgeom", sJSON)
        CreateCartoImageV1(GetMyDaldarixDesktopImageLibraryFolder() & "\" & sFilename, SGEOM)

      End If
      If sImageType = "CartoMapV2" Then
        Dim sValueMap As String = "CartoMap"
        ' A "ZE" zoom code is read from the fifth colon field, and the same code is used both as
        ' the generator suffix and in the file name looked up below.
        If sText.Contains("ZE") Then sValueMap = getCSVField(4, sText, ":")
        'might need to be resolved from shape
        sFilename = ExtractJSONfield("_FOID", sJSON).Trim & "-" & sValueMap & ".JPG"
        'can create this image now
        CreateCartoImageV2(GetMyDaldarixDesktopImageLibraryFolder(), sJSON, sValueMap)
      End If

      ' Keeps only the file name, so a stored relative path does not put extra folder separators
      ' into the local path or the download URL.
      If sFilename.Contains("/") Then sFilename = Path.GetFileName(sFilename) 'avoid multiple folder slashes in URLS

      Dim sLocalJPG As String = GetMyDaldarixDesktopImageLibraryFolder() & "\" & sFilename
      ' "HYPER" in the placeholder makes the picture a link to the same file on the photo server.
      If sText.Contains("HYPER") Then sHYPERTarget = sSERVERURL & "/" & sFilename
      ' If the image is not in the desktop image library, it is looked for next to _sSource.
      If Not File.Exists(sLocalJPG) And _sSource <> "" Then
        'as a last resort try the WITHOUT JFL survey locations
        Dim sLocal As String = Path.GetDirectoryName(_sSource) & "\" & sFilename
        If File.Exists(sLocal) Then sLocalJPG = sLocal
      End If
      ' Only names containing ".JPG" are downloaded, at a width of 800, so missing PNG sketches or
      ' maps stay missing and the paragraph is cleared.
      If Not File.Exists(sLocalJPG) And sFilename.ToUpper.Contains(".JPG") Then 'want to do this for JPGS only
        'download copy of source image from purtal
        sLocalJPG = CreateLocalImage(sSERVERURL, sLocalJPG, 800)
      End If
      ' MapJPG always uses the Print.JPG in the temp folder, whatever the JSON holds;
      ' ProduceTitleBlock relies on this for its map.
      If sImageType = "MapJPG" Then sLocalJPG = GetTempFolder() & "\Print.JPG"
      If sImageType = "ProfileJPG" Then
        Dim myProfile As New clsProfileGraph
        sLocalJPG = GetTempFolder() & "\Profile.JPG"
        If Not myProfile.GenProfile(_SourceJFL, sLocalJPG, 3000, 800) Then
          MsgBox("Problem")
        End If
      End If
      ' "LocationMapJPG#3" gives area 3 and the path "<export folder>\<FOID>-3-Map.JPG". A handler
      ' of eRequestMap is expected to write that file. RaiseEvent runs the handlers before
      ' returning, so the existence check below sees their output.
      If sImageType.StartsWith("LocationMapJPG") Then
        Dim iAreaNO As Integer = getCSVFieldI(1, sImageType, "#")
        sLocalJPG = _sExportFolder & "\" & ExtractJSONfield("_FOID", sJSON) & "-" & iAreaNO.ToString & "-Map.JPG"
        RaiseEvent eRequestMap(ExtractJSONfield("_GEOM", sJSON), iAreaNO, sLocalJPG)
      End If
      ' Same as above, but the file goes to the temp folder and "MAINTAIN" is sent in place of a
      ' geometry.
      If sImageType.StartsWith("PrintFixedJPG") Then
        Dim iAreaNO As Integer = getCSVFieldI(1, sImageType, "#")
        sLocalJPG = GetTempFolder() & "\Print-" & iAreaNO.ToString & "-Map.JPG"
        RaiseEvent eRequestMap("MAINTAIN", iAreaNO, sLocalJPG)
      End If
      If sImageType.StartsWith("MapJPG") Then
        Dim iAreaNO As Integer = getCSVFieldI(1, sImageType, "#")
      End If

      If File.Exists(sLocalJPG) Then
        ' The size field is read only when there are more than two colons, so "{IMAGE:x:60}" keeps
        ' the default 200 while "{IMAGE:x:60:}" uses 60.
        If getCharCount(sText, ":") > 2 Then dWidthCM = getCSVFieldN(2, sText, ":")
        If getCharCount(sText, ":") > 3 Then dResize = getCSVFieldN(3, sText, ":")
        ' Sizes of 10 or less are scaled by 50, so a template value of 4 becomes 200.
        If dWidthCM <= 10 Then dWidthCM *= 50
        myPara.Text = ""
        Dim byPhoto() As Byte = File.ReadAllBytes(sLocalJPG)
        ' The resize factor crops the picture's height. Values of 1 or less are fractions: 0.5
        ' keeps the top half at full scale. Values above 1 are percentages: 40 keeps the middle
        ' 40% band.
        If dResize <> 1 Then
          Dim bBigFirst As Boolean = False
          Dim bmSource As Bitmap = LoadImageFromFileNoLocking(sLocalJPG)
          If dResize > 1 Then
            dResize /= 100
            bBigFirst = True
          End If
          ' The destination keeps the source width and only the height changes; with 1000x800 and
          ' factor 0.4 it is 1000x320.
          Dim bmDestination As New Bitmap(bmSource.Width, CInt(bmSource.Height * dResize))
          Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmDestination)

          If Not bBigFirst Then
            g.DrawImage(bmSource, 0, 0, bmSource.Width, bmSource.Height)
          Else
            ' The source band starts at height/2 - band/2: 400 - 160 = 240, so source rows 240–559
            ' are drawn into the 320-pixel destination.
            g.DrawImage(bmSource, New Rectangle(0, 0, bmDestination.Width, bmDestination.Height), New Rectangle(0, CInt(bmSource.Height / 2 - bmDestination.Height / 2), bmSource.Width, bmDestination.Height), GraphicsUnit.Pixel)
          End If

          g.Dispose()
          bmSource.Dispose()
          ' The cropped bitmap is encoded back to JPEG bytes, so both the plain and the
          ' hyperlinked picture paths below take the same byte array.
          bmSource = CType(bmDestination.Clone, Bitmap)
          Dim ms As New MemoryStream()
          bmSource.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
          byPhoto = ms.ToArray()
          ms.Dispose() : bmSource.Dispose() : bmDestination.Dispose()

        End If
        ' The size value sets the picture's height in points, and the width follows the image's
        ' aspect ratio: a 4:3 image at 200 becomes 267x200.
        If sHYPERTarget = "" Then
          Dim Pic As DocPicture = myPara.AppendPicture(byPhoto)
          Dim r As Double = Pic.Width / Pic.Height
          Pic.Height = CType(dWidthCM, Single)
          Pic.Width = CType(dWidthCM * r, Single)
          byPhoto = Nothing
        Else
          ' For a hyperlink, the picture is built detached from the paragraph and then given to
          ' AppendHyperlink as the link's content, instead of being appended directly.
          Dim Pic As New DocPicture(myPara.Document)
          Pic.LoadImage(byPhoto)
          Dim r As Double = Pic.Width / Pic.Height
          Pic.Height = CType(dWidthCM, Single)
          Pic.Width = CType(dWidthCM * r, Single)
          byPhoto = Nothing
          myPara.AppendHyperlink(sHYPERTarget, Pic, HyperlinkType.WebLink)
        End If
      Else
        ' When no image file can be found or made, the placeholder text is removed, so the report
        ' shows an empty paragraph rather than raw "{IMAGE...}".
        myPara.Text = ""
      End If
      sText = ""
      iHeight = 0
    Else
      'Resolve {HULL-PILOT}
      Dim bTickBefore As Boolean = False
      Dim bTickAfter As Boolean = False

      ' Resolves the first "{...}" and splices the value back in, then searches again from the
      ' start, until no pair is left. A value that itself contains braces is therefore resolved
      ' again on the next pass.
      While True
        Dim iPos1 As Integer = sText.IndexOf("{")
        ' The closing brace is searched for only after the opening one; if either is missing, the
        ' loop ends and any partial text stays as it is.
        Dim iPOS2 As Integer = sText.IndexOf("}", iPos1 + 1)
        If iPos1 = -1 Or iPOS2 = -1 Then Exit While
        Dim sKey As String = sText.Substring(iPos1 + 1, iPOS2 - iPos1 - 1)
        Dim sNewValue As String = ExtractJSONfield(sKey, sJSON)
        ' "{Field=Yes|T|B}" compares Field with "Yes". A match gives "#T#Yes", anything else
        ' "#B#Yes". The marker is removed further down and sets the tick flag before or after.
        If sKey.Contains("=") Then  'special case
          Dim sRem As String = sKey
          sKey = getCSVField(0, sRem, "=")
          Dim sCodes As String = getCSVField(1, sRem, "=")
          Dim sClassVal As String = ExtractJSONfield(sKey, sJSON)
          If sClassVal = getCSVField(0, sCodes, "|") Then
            sNewValue = "#" & getCSVField(1, sCodes, "|") & "#" & getCSVField(0, sCodes, "|")
          Else
            sNewValue = "#" & getCSVField(2, sCodes, "|") & "#" & getCSVField(0, sCodes, "|")
          End If
        End If

        ' "{SUB(Top,Bottom)}" subtracts the two numeric fields: 12.5 and 11.2 give "1.300". If
        ' either field is empty, the result is an empty string.
        If sKey.StartsWith("SUB(") Then
          sKey = sKey.Substring(4, sKey.Length - 5)
          Dim sFirst As String = getCSVField(0, sKey, ",")
          Dim sSecond As String = getCSVField(1, sKey, ",")
          Dim sF As String = ExtractJSONfield(sFirst, sJSON).Trim
          Dim sS As String = ExtractJSONfield(sSecond, sJSON).Trim
          If sF <> "" And sS <> "" Then
            sNewValue = (ToDouble(sF) - ToDouble(sS)).ToString("0.000")
          Else
            sNewValue = "" ' Compflag did not have this need, but should in the next version
          End If
        End If
        ' For stored values of the form "value|extra", only the part before the first pipe is
        ' printed.
        If sNewValue.Contains("|") Then sNewValue = getCSVField(0, sNewValue, "|") 'used for __locale
        ' X, Y and Z are always taken from the _GEOM point, which overrides any JSON field with
        ' those names.
        If sKey = "X" Or sKey = "Y" Or sKey = "Z" Then sNewValue = GetFromGeomtry(sKey, ExtractJSONfield("_GEOM", sJSON))
        ' FOID reads _FOID; when line walking is on, "A-B-C" prints as "C".
        If sKey = "FOID" Then
          sNewValue = ExtractJSONfield("_FOID", sJSON)
          If _gLineWalking Then
            sNewValue = getCSVField(2, sNewValue, "-")
          End If
        End If
        If sNewValue = "Tick" Then sNewValue = "√" 'this causes an issue for my phone client to print as a question mark
        ' A value starting with "#T#" or "#B#" has the marker stripped and sets a flag, and the
        ' paragraph then gets a marker character added in front.
        If sNewValue.StartsWith("#T#") Then
          sNewValue = sNewValue.Substring(3).Trim
          bTickBefore = True
        End If
        If sNewValue.StartsWith("#B#") Then
          sNewValue = sNewValue.Substring(3).Trim
          bTickAfter = True
        End If

        If sKey = "POSTCODE" Then
          sNewValue = LookUpPostcode(ExtractJSONfield("_GEOM", sJSON))
        End If

        ' The whole placeholder, braces included, is replaced by the value, and the text on both
        ' sides is kept.
        sText = sText.Substring(0, iPos1) & sNewValue & sText.Substring(iPOS2 + 1)
      End While
      myPara.Text = sText
      ' Both flags put a character in front of the text; they differ only in the code point used.
      If bTickBefore Then myPara.Text = System.Convert.ToChar(9745) & myPara.Text
      If bTickAfter Then myPara.Text = System.Convert.ToChar(9746) & myPara.Text
    End If
    Return sNewText
  End Function
  ''' <summary>
  ''' Makes one pass over the JFL to find the earliest and latest _EDITTED times and the first POINT
  ''' geometry. If a record has no edit time, the far and early starting values are what the two
  ''' formatted dates report.
  ''' </summary>
  Private Sub ExtractJobSummary(ByVal sJFL As String, ByRef sFirstPoint As String, ByRef sLastPoint As String, ByRef sFirstGeom As String)
    If Not File.Exists(sJFL) Then Exit Sub
    Dim reader As New StreamReader(sJFL)
    ' These starting values make sure the first real edit time replaces each bound; they must lie
    ' outside the range of any real data.
    Dim DateFar As Date = DateSerial(2099, 1, 1)
    Dim DateRecent As Date = DateSerial(2000, 1, 1)
    While True
      Dim sLINE As String = reader.ReadLine
      If sLINE Is Nothing Then Exit While
      Dim sEdited As String = ExtractJSONfield("_EDITTED", sLINE)
      If sEdited <> "" Then
        Dim dt As Date = ToDate(sEdited)
        If dt < DateFar Then DateFar = dt
        If dt > DateRecent Then DateRecent = dt
      End If
      Dim sGEOM As String = ExtractJSONfield("_GEOM", sLINE)
      ' Only the first POINT is kept, because sFirstGeom is no longer empty after that; line and
      ' polygon geometries are skipped.
      If sGEOM.StartsWith("POINT") And sFirstGeom = "" Then sFirstGeom = sGEOM

    End While
    reader.Close()
    sFirstPoint = StandardDate(DateFar, True)
    sLastPoint = StandardDate(DateRecent, True)
  End Sub
  ''' <summary>
  ''' Renders one record into a copy of a template and saves it as sDOCX. An existing output is kept
  ''' unless OVERRITEDOCX is "1", so repeated runs skip reports that are already done. Body
  ''' paragraphs, table cells and text boxes are processed; headers and footers are not.
  ''' </summary>
  Private Sub ConvertSingleLineJSONtoDOCX(ByVal sJSON As String, ByVal sTemplate As String, ByVal sDOCX As String, bProcessPhotos As Boolean)
    Dim myDoc As Spire.Doc.Document = New Spire.Doc.Document
    ' With OVERRITEDOCX set to "1" the old file is removed first, so the check that follows lets
    ' generation go ahead.
    If GetConfigSetting("OVERRITEDOCX") = "1" Then DeleteFile(sDOCX)
    If File.Exists(sDOCX) Then Exit Sub
    DeleteFile(sDOCX)
    myDoc.LoadFromFile(sTemplate)

    'first deal with Tables needing to be deleted
    For Each sct As Spire.Doc.Section In myDoc.Sections
      ' Body paragraphs of each section are resolved first, and then the tables of that same
      ' section.
      For Each myParagraph As Paragraph In sct.Paragraphs
        Dim sText As String = myParagraph.Text
        Debug.Print(sText)
        If sText.Contains("{") Then
          UpDateParagraphText(myParagraph, sJSON)
        End If
      Next
      'removing tables if they contain nothing
      Dim SectionsToKill As New List(Of Integer)
      Dim iTableIDX As Integer = 0
      For Each table As Table In sct.Tables
        Dim bDeleteTable As Boolean = False
        For Each row As TableRow In table.Rows
          For Each cell As TableCell In row.Cells
            For Each myParagraph As Paragraph In cell.Paragraphs
              Dim sText As String = myParagraph.Text
              Debug.Print(sText)
              If sText.Contains("{") Then
                UpDateParagraphText(myParagraph, sJSON)
                Dim sNewText As String = myParagraph.Text
                ' A cell paragraph that resolves to exactly "<DeleteTableIfBlank>" marks the whole
                ' table for deletion. If other text is also present, only the marker is taken out
                ' and the table stays.
                If sNewText.Contains("<DeleteTableIfBlank>") Then
                  If sNewText = "<DeleteTableIfBlank>" Then
                    bDeleteTable = True
                  Else
                    myParagraph.Text = sNewText.Replace("<DeleteTableIfBlank>", "")
                  End If
                End If

              End If
            Next
          Next
        Next
        If bDeleteTable Then SectionsToKill.Add(iTableIDX)
        iTableIDX += 1
      Next
      'now remove the tables
      For iIndex As Integer = SectionsToKill.Count - 1 To 0 Step -1
        sct.Tables.RemoveAt(SectionsToKill(iIndex))
      Next
    Next
    ' Text boxes are processed across the whole document, after all sections.
    For Each tBox As Spire.Doc.Fields.TextBox In myDoc.TextBoxes
      For Each myParagraph As Paragraph In tBox.Body.Paragraphs
        Dim sText As String = myParagraph.Text
        Debug.Print(sText)
        If sText.Contains("{") Then
          UpDateParagraphText(myParagraph, sJSON)
        End If
      Next
    Next 'need textboxes

    Directory.CreateDirectory(Path.GetDirectoryName(sDOCX))
    ' The document is only saved when DeleteFile reports success; otherwise the user is told the
    ' file could not be cleared and the output is not written.
    If DeleteFile(sDOCX) Then
      myDoc.SaveToFile(sDOCX)
    Else
      MsgBox("Unable to clear file." & Environment.NewLine & sDOCX)
    End If
    myDoc.Close()
    myDoc.Dispose()
    GC.Collect()
  End Sub
  ''' <summary>
  ''' Resolves placeholders only in paragraphs inside tables in each section's headers and footers,
  ''' then saves to sDOCX. Body text and headers outside tables are left as they are.
  ''' </summary>
  Private Sub ConvertSingleLineJSONtoHeader(ByVal sJSON As String, ByVal sTemplate As String, ByVal sDOCX As String)
    Dim myDoc As New Spire.Doc.Document
    myDoc.LoadFromFile(sTemplate)
    For Each sct As Section In myDoc.Sections
      For Each head As HeaderFooter In sct.HeadersFooters
        For Each table As Table In head.Tables
          For Each row As TableRow In table.Rows
            For Each cell As TableCell In row.Cells
              For Each myParagraph As Paragraph In cell.Paragraphs
                Dim sText As String = myParagraph.Text
                Debug.Print(sText)
                If sText.Contains("{") Then
                  UpDateParagraphText(myParagraph, sJSON)
                End If
              Next
            Next
          Next
        Next

      Next
    Next
    Directory.CreateDirectory(Path.GetDirectoryName(sDOCX))
    myDoc.SaveToFile(sDOCX)
  End Sub
  ''' <summary>
  ''' Converts an entire export job JFL to a single page DOCX title block
  ''' </summary>
  ''' <param name="sDOCX"></param>
  ''' <param name="sLoadedJFL"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ProduceTitleBlock(ByVal sDOCX As String, ByVal sLoadedJFL As String) As Boolean
    ' Builds a record from the job summary and fills Resources\Print.docx with it. The record
    ' holds the first point geometry, a MapJPG entry (which makes {IMAGE:MapJPG} use
    ' temp\Print.JPG), the job name, the current time and the first and last edit times. It
    ' returns False only when that template is missing.
    Dim sDocXml As String = GetMyDaldarixFolder() & "\Resources\Print.docx"
    Dim sFirstPoint As String = ""
    Dim sLastPoint As String = ""
    Dim sFirstGeom As String = ""
    _SourceJFL = sLoadedJFL
    ExtractJobSummary(sLoadedJFL, sFirstPoint, sLastPoint, sFirstGeom)
    If File.Exists(sDocXml) Then
      Dim sJSON As String = ""
      sJSON &= ExportHelper.mkJSONpair("_GEOM", sFirstGeom) & ","
      sJSON &= ExportHelper.mkJSONpair("MapJPG", "Print.JPG") & ","
      sJSON &= ExportHelper.mkJSONpair("JOBLOADED", Path.GetFileNameWithoutExtension(sLoadedJFL)) & ","
      sJSON &= ExportHelper.mkJSONpair("TIMENOW", StandardDate(Now, True)) & ","
      sJSON &= ExportHelper.mkJSONpair("FIRSTPOINT", sFirstPoint) & ","
      sJSON &= ExportHelper.mkJSONpair("LASTPOINT", sLastPoint)
      ConvertSingleLineJSONtoDOCX(sJSON, sDocXml, sDOCX, True)
      Return True
    Else
      Return False
    End If
  End Function
  Private Sub CopyAnyPhotos(ByVal sJSON As String, sTargetFolder As String)
    Dim sExportPhotoSetting As String = GetConfigSetting("EXPORTPHOTO")
    ' With EXPORTPHOTO set to LIBRARY, every JPG in the report's folder is deleted and nothing
    ' else happens.
    If sExportPhotoSetting = "LIBRARY" Then
      DeleteFiles(sTargetFolder, "*.JPG")
      Exit Sub
    End If
    Dim myReport As List(Of String) = ExtractJSONFieldNames(sJSON)
    For Each sField In myReport
      Dim sValue As String = ExtractJSONfield(sField, sJSON)
      If sValue.ToUpper.IndexOf(".JPG") > 0 Then
        'a photo
        sValue = _myExportHelper.ExpandPathToJPG(sValue)

      End If
    Next
  End Sub

  ''' <summary>
  ''' Picks a template for a class. It tries, in order: any "*class*.docx" in the current project's
  ''' template folder, an exact "&lt;class&gt;.docx" in Templates, then any "*class*.doc?" in
  ''' Templates. It returns the first file found, or an empty string.
  ''' </summary>
  Private Function FindDOCXTemplate(ByVal sCLASS As String) As String
    Dim sFiles() As String = Nothing
    Dim count As Integer = 0
    If _sProject <> "" Then
      Dim sFullTemplatePath As String = GetMyDaldarixFormsFolder() & "\Templates\" & _sProject
      If Directory.Exists(sFullTemplatePath) Then
        sFiles = Directory.GetFiles(sFullTemplatePath, "*" & sCLASS & "*.docx")
        count = sFiles.Count

      End If
    End If
    ' The shared Templates folder is only searched when the project search found nothing, so
    ' project templates take priority.
    If count = 0 Then
      Dim sPath = GetMyDaldarixFormsFolder() & "\Templates"
      Dim sSingleFile As String = sPath & "\" & sCLASS & ".docx"
      If File.Exists(sSingleFile) Then Return sSingleFile
      If Directory.Exists(sPath) Then
        sFiles = Directory.GetFiles(GetMyDaldarixFormsFolder() & "\Templates", "*" & sCLASS & "*.doc?")
        count = sFiles.Count
      End If
    End If
    If count > 0 Then Return sFiles(0)
    Return ""
  End Function
  ''' <summary>
  ''' Reads per-class overrides from K-DOCX.TXT in the desktop data folder. For class "Valve", a
  ''' "Valve-FOLDER" key replaces the export folder and a "Valve-DOCNAME" key replaces the file name
  ''' field. Missing or empty keys leave the values passed in unchanged.
  ''' </summary>
  Private Sub OverrideSpecificSettings(ByVal sClass As String, ByRef sExportFolder As String, ByRef sNewDOCXFilenameField As String)
    'KEY NAMES ARE EXPORT CLASS+"-FOLDER" ie STCPIPE-FOLDER
    Dim sFilename As String = GetMyDaldarixDesktopDataFolder() & "\K-DOCX.TXT"
    Dim sFolder As String = sClass & "-FOLDER"
    Dim sNewFolder As String = pelritoUtils.GetSetting(sFolder, sFilename, -1)
    If sNewFolder <> "" Then sExportFolder = sNewFolder
    Dim sDocName As String = sClass & "-DOCNAME"
    Dim sNEwDNField As String = pelritoUtils.GetSetting(sDocName, sFilename, -1)
    If sNEwDNField <> "" Then sNewDOCXFilenameField = sNEwDNField
  End Sub
  Private Function sNiceEditedDate(sDate As String) As String
    Dim DT As Date = ToDate(sDate)
    Return ShortReadableDate(DT)
  End Function
  ''' <summary>
  ''' Builds a file name from one field or from several fields joined with "+". "Area+Ref" with
  ''' values "North" and "12" gives "North_12". Empty values at either end leave no stray
  ''' underscore, because underscores are trimmed from both ends.
  ''' </summary>
  Private Function GenSpecificFileName(sFilenameField As String, sJSN As String) As String
    If Not sFilenameField.Contains("+") Then
      Dim sDOCXFilenameProcessed As String = ExtractJSONfield(sFilenameField, sJSN)
      Return sDOCXFilenameProcessed
    Else
      Dim sFinalFilename As String = ""
      Dim sComponents() As String = sFilenameField.Split("+"c)
      For Each sComp In sComponents
        Dim sResult As String = ExtractJSONfield(sComp, sJSN)
        sFinalFilename &= sResult & "_"
      Next
      Return sFinalFilename.Trim("_"c)
    End If
  End Function
  ''' <summary>
  ''' Replaces one {Field} token in a folder path. "C:\Out\{Area}" becomes "C:\Out\" followed by the
  ''' Area value. Text after the closing brace is not kept, and only the first token is resolved.
  ''' </summary>
  Private Function ReplaceFieldToken(sSPECIFICExportFolder As String, sJSN As String) As String

    sSPECIFICExportFolder = sSPECIFICExportFolder.Replace("}", "{")
    Dim sToken As String = getCSVField(1, sSPECIFICExportFolder, "{")
    Dim sPath As String = getCSVField(0, sSPECIFICExportFolder, "{")
    Dim sNewFolderVal As String = ExtractJSONfield(sToken, sJSN)
    Dim sFinalFilepath As String = sPath & sNewFolderVal
    Return sFinalFilepath
  End Function
  ''' <summary>
  ''' When the record has an emailto value, a .email file named by the current tick count is written
  ''' to the cache folder. Its lines are the recipients, a subject, a body line and the report path.
  ''' </summary>
  Private Sub ExtractAnyEmails(ByVal sJSN As String, sNewDOCX As String)
    Dim sEmailTo As String = ExtractJSONfield("emailto", sJSN)
    If sEmailTo = "" Then Exit Sub
    'make a cached email file
    Dim sPersistFileName As String = GetMyDaldarixFolder() & "\Cache\" & DateTime.Now.Ticks.ToString & ".email"
    WriteCompleteFile(sPersistFileName, sEmailTo & Environment.NewLine & "K-Console Report" & Environment.NewLine & "You have been selected To receive the following attached report by a K-Mobile user" & Environment.NewLine & sNewDOCX)
  End Sub
  ''' <summary>
  ''' Flattens a whole JFL into one record of class sSingleFormToCreate, with _FOID set to the JFL's
  ''' file name. Each field of each record becomes "Class!Field_NN", where NN counts records of that
  ''' class: the second Valve record's Size is stored as "Valve!Size_02". The temp JFL starts with
  ''' the original first line and then the combined record.
  ''' </summary>
  Private Function CombineToSingleRecord(sJFL As String, ByVal sSingleFormToCreate As String) As String
    Dim sTempJFL As String = GetTempFolder() & "\SingleLine.JFL"
    Dim sNewRecord As String = ""
    Dim sLines As String() = File.ReadAllLines(sJFL)
    Dim myExportHelper As New ExportHelper()
    Dim lClasses As List(Of ExportHelper.ClassSummaryType) = myExportHelper.ExtractClassList(sJFL)
    Dim sFirstRecord As String = ""
    sNewRecord &= mkJSONpair("_CLASS", sSingleFormToCreate) & ","
    sNewRecord &= mkJSONpair("_FOID", Path.GetFileNameWithoutExtension(sJFL)) & ","
    For Each clsType As ExportHelper.ClassSummaryType In lClasses
      Dim iClassCounter As Integer = 0
      For Each sLine As String In sLines
        If sFirstRecord = "" Then sFirstRecord = sLine
        Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
        If sClass = clsType.sClass Then
          iClassCounter += 1
          Dim lHeaders As List(Of String) = ExtractJSONFieldNames(sLine)
          For Each sFieldName As String In lHeaders
            ' The counter is formatted with two digits, so template placeholders must use "_01",
            ' "_02" and so on; a class with more than 99 records gets three-digit suffixes.
            sNewRecord &= mkJSONpair(sClass & "!" & sFieldName & "_" & iClassCounter.ToString("00"), ExtractJSONfield(sFieldName, sLine)) & ","
          Next
        End If
      Next
    Next

    ' Keeping the original first line in front means the job header line is still read first, so
    ' the project is set before the combined record is processed.
    WriteCompleteFile(sTempJFL, sFirstRecord & Environment.NewLine & "{" & sNewRecord & "}")
    Return sTempJFL
  End Function
  ''' <summary>
  ''' Any old archive is deleted first so the new one holds only this run's reports. Every file is
  ''' added at the archive root, with no folder structure.
  ''' </summary>
  Private Sub ZipAllExports(ByVal sZIP As String, sListOfExports As List(Of String))
    DeleteFile(sZIP)
    Dim zZipFile As New Ionic.Zip.ZipFile(sZIP)
    For Each sFILE As String In sListOfExports
      zZipFile.AddFile(sFILE, "")
    Next
    zZipFile.Save()
    zZipFile = Nothing
  End Sub
  ''' <summary>
  ''' The trailing separator stops "C:\Out" from matching "C:\Outside\x". GetFullPath resolves "..",
  ''' so a name such as "..\x" is found to be outside the folder.
  ''' </summary>
  Private Shared Function IsPathInsideFolder(ByVal sFolder As String, ByVal sFile As String) As Boolean
    Dim sBase As String = Path.GetFullPath(sFolder & "\")
    Dim sFull As String = Path.GetFullPath(sFile)
    Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
  End Function
  ''' <summary>
  ''' Writes a message file named "&lt;user&gt;~&lt;ticks&gt;.txt" into the company's Notifications
  ''' folder. Nothing is written when the company or user is empty or the company folder does not
  ''' exist.
  ''' </summary>
  Private Sub DropNotificationFile(ByVal sCompany As String, sPortalUser As String, ByVal sMessage As String)
    If sCompany = "" Then Exit Sub
    If sPortalUser = "" Then Exit Sub
    Dim sCompanyRoot As String = "C:\daldarix\Docs\WebData\" & sCompany
    If Not Directory.Exists(sCompanyRoot) Then Exit Sub
    Dim sNoteFolder As String = sCompanyRoot & "\Notifications"
    Directory.CreateDirectory(sNoteFolder)
    Dim sGeneratedFilename As String = sNoteFolder & "\" & sPortalUser & "~" & DateTime.Now.Ticks.ToString & ".txt"
    WriteCompleteFile(sGeneratedFilename, sMessage)
  End Sub
  ''' <summary>
  ''' Turns every record of a JFL into its own report and then optionally zips and merges them. The
  ''' JFL may first be rewritten by relation combining or single-record mode. Job header lines set
  ''' the project, and each classed record is rendered with its template into an export folder. It
  ''' always returns True, even when no report was written.
  ''' </summary>
  Public Function ConvertJFLtoDOCX(ByVal sJFL As String, ByVal sDOCX As String) As Boolean

    'pick up template file which is keyed by the class of the JSON
    'for each JSON replace all elements in the template file encased in {}

    Dim sExportFOLDERField As String = GetConfigSetting("DOCXSUFFIX")
    Dim lListOfDOCs As New List(Of String)
    Dim sFinalCompiledDOCX As String = ""
    Dim myPTE As New clsSTCfunctions

    logtofile("process file:" & sJFL)
    logtofile("docx:" & sDOCX)

    'produce a zip file if required
    Dim sCommonZIP As String = ""
    ' A target ending in ".ZIP" (checked case-sensitively) means the reports are zipped to that
    ' path; the reports themselves are named as if the target were a .docx.
    If sDOCX.Contains(".ZIP") Then
      sCommonZIP = sDOCX
      sDOCX = Path.ChangeExtension(sDOCX, ".docx")
    End If
    ' Reports go by default to a "<name>_Files" folder next to the target. An "IISGEN" path uses
    ' the target's own folder, and a "reportapp" path uses the transfer-queue exports folder,
    ' which is the folder MergeDocList reads from.
    Dim sExportFolder As String = Path.GetDirectoryName(sDOCX) & "\" & Path.GetFileNameWithoutExtension(sDOCX) & "_Files"
    If sDOCX.Contains("IISGEN") Then
      sExportFolder = Path.GetDirectoryName(sDOCX)
    End If
    If sDOCX.ToLower.Contains("reportapp") Then
      sExportFolder = GetMyDaldarixFolder() & "\TransferQueue\exports"
    End If


    Dim iAddMasterDOCX As Integer = 0
    Dim iCombineRelations As Integer = 0
    Dim bNewCombineJFLCreated As Boolean = False


    ' A positive DOCXCOMBINERELATIONS value replaces sJFL with a combined temporary JFL; the flag
    ' set here has that file deleted at the end of the method.
    iCombineRelations = ToInt(GetConfigSetting("DOCXCOMBINERELATIONS"))
    logtofile("Combine Mode" & iCombineRelations)
    If iCombineRelations > 0 Then
      sJFL = myPTE.CombineRelations(sJFL, iCombineRelations)
      logtofile("NEwsJFL " & sJFL)
      bNewCombineJFLCreated = True
    End If

    Dim sDOCXFilenameField As String = GetConfigSetting("DOCXFILENAMEFIELD")

    Dim sLocalPostCodeFolder As String = GetMyDaldarixDesktopDataFolder() & "\PostCodes"
    If Not Directory.Exists(sLocalPostCodeFolder) Then sLocalPostCodeFolder = "E\OS\Downloaded PostCodes"
    ' The post-code finder is only created when a post-code folder exists, either in the desktop
    ' data folder or at the fixed fallback path.
    If Directory.Exists(sLocalPostCodeFolder) Then _myPostCoder = New clsPostCodeFinder(sLocalPostCodeFolder)


    'exports to a single record final file entry in JFL

    Dim sSingleFormToCreate As String = GetConfigSetting("USESINGLEDOC")
    ' With USESINGLEDOC set, the whole job becomes one combined record, so one report of that
    ' class is produced instead of one report per record.
    If sSingleFormToCreate <> "" Then
      Dim sSINGlerecordJFL As String = CombineToSingleRecord(sJFL, sSingleFormToCreate)
      sJFL = sSINGlerecordJFL
    End If

    If GetConfigSetting("DOCXWARNOVERWRITE") = "1" Then _bAllowUserInteact = True
    ' Read before the record loop because GetWebConfigSetting and the notifications need the
    ' company name while records are being processed.
    Dim sCompany As String = ExtractMasterCompanyName(sJFL)
    _sCompany = sCompany


    logtofile("About to start")
    Dim reader As New StreamReader(sJFL)
    While True
      Dim sLine As String = reader.ReadLine
      If sLine Is Nothing Then Exit While
      logtofile("Processing Single JSN Line:" & sLine)
      ' Each line is passed through mkForceDaldarixJSON before any field is read, so the field
      ' extraction below works on that result.
      sLine = mkForceDaldarixJSON(sLine)
      Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
      Dim sFOID As String = ExtractJSONfield("_FOID", sLine)
      Dim sSPECIFICExportFolder As String = sExportFolder
      Dim sDefaultFilenameField As String = sDOCXFilenameField
      Dim bAddFeature As Boolean = False
      Dim bAddDate As Boolean = False
      Dim bAddFOID As Boolean = False
      ' The per-record folder and file-name field start from the global settings and may be
      ' overridden for this class by K-DOCX.TXT.
      OverrideSpecificSettings(sClass, sSPECIFICExportFolder, sDefaultFilenameField)
      ' Markers in the file-name field: "Feature+Name+Date" puts the template name in front and
      ' the edit date at the end, "FOID+Name" puts the FOID in front. Replace removes every
      ' occurrence of a marker, not only the prefix or suffix.
      If sDefaultFilenameField.StartsWith("Feature+") Then
        bAddFeature = True
        sDefaultFilenameField = sDefaultFilenameField.Replace("Feature+", "")
      End If
      If sDefaultFilenameField.EndsWith("+Date") Then
        bAddDate = True
        sDefaultFilenameField = sDefaultFilenameField.Replace("+Date", "")
      End If
      If sDefaultFilenameField.StartsWith("FOID+") Then
        bAddFOID = True
        sDefaultFilenameField = sDefaultFilenameField.Replace("FOID+", "")
      End If
      ' A {Field} token in the folder is resolved per record, so records can be filed into folders
      ' named after one of their values.
      If sSPECIFICExportFolder.Contains("{") Then sSPECIFICExportFolder = ReplaceFieldToken(sSPECIFICExportFolder, sLine)
      _sExportFolder = sSPECIFICExportFolder
      _myExportHelper.ReadJPGOptions(sSPECIFICExportFolder)


      Directory.CreateDirectory(sSPECIFICExportFolder)
      logtofile("Proessing Class :" & sClass)
      ' A record without a class is a job header: its NAME and PROJECT are read and no report is
      ' made for it.
      If sClass = "" Then
        Dim sJOBNAME As String = ExtractJSONfield("NAME", sLine)
        If sJOBNAME <> "" Then
          _sProject = ExtractJSONfield("PROJECT", sLine)
          sFOID = sJOBNAME
        End If
      Else

        Dim sFileName As String = sFOID
        ' If FindDOCXTemplate finds nothing, an exact "<class>.doc" is tried and then
        ' "<class>.docx"; a class with no template is skipped silently.
        Dim sTemplateDOCX As String = FindDOCXTemplate(sClass)
        If sTemplateDOCX = "" Then sTemplateDOCX = GetMyDaldarixFormsFolder() & "\Templates\" & sClass & ".doc"
        If Not File.Exists(sTemplateDOCX) Then sTemplateDOCX = GetMyDaldarixFormsFolder() & "\Templates\" & sClass & ".docx"
        If File.Exists(sTemplateDOCX) Then
          logtofile("Using Template:" & sTemplateDOCX)
          Dim bCont As Boolean = True
          ' The name starts as the FOID. It is then replaced by the computed field name when that
          ' is non-empty, and the template name, date, FOID and DOCXSUFFIX value are added. For
          ' example: Feature "Valve", name "V12", suffix "North" gives "Valve_V12_North".
          If sDefaultFilenameField <> "" Then
            Dim sOVVerDOCXFilenameProcessed As String = GenSpecificFileName(sDefaultFilenameField, sLine)
            If sOVVerDOCXFilenameProcessed <> "" Then
              sFileName = sOVVerDOCXFilenameProcessed
            End If
          End If
          If bAddFeature Then
            sFileName = Path.GetFileNameWithoutExtension(sTemplateDOCX) & "_" & sFileName
          End If
          If bAddDate Then
            sFileName = sFileName & "_" & sNiceEditedDate(ExtractJSONfield("_EDITTED", sLine))
          End If
          If bAddFOID Then
            sFileName = sFOID & "_" & sFileName
          End If
          If sExportFOLDERField <> "" Then
            Dim sTabLabelSuffix As String = ExtractJSONfield(sExportFOLDERField, sLine)
            If sTabLabelSuffix <> "" Then sFileName &= "_" & sTabLabelSuffix
          End If
          ' Holds the jobname of the last record reached here; a non-empty value names the zip
          ' created after the loop.
          sFinalCompiledDOCX = ExtractJSONfield("jobname", sLine)
          Dim sNewDOCX As String = sSPECIFICExportFolder & "\" & sFileName & Path.GetExtension(sDOCX)
          ' A name that resolves outside the export folder, for example one built from a field
          ' value containing "..\", is logged and that record is skipped.
          If Not IsPathInsideFolder(sSPECIFICExportFolder, sNewDOCX) Then
            logtofile("Report name outside export folder:" & sFileName)
            bCont = False
          End If
          ' An existing report is only asked about in interactive mode; otherwise the call below
          ' keeps the existing file unless OVERRITEDOCX is set.
          If bCont And _bAllowUserInteact And File.Exists(sNewDOCX) Then
            If Windows.Forms.MessageBox.Show("Overwrite " & sNewDOCX, "Console", Windows.Forms.MessageBoxButtons.YesNo, Windows.Forms.MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
              bCont = False
            End If
          End If
          ' Start and finish notifications surround the render. Only reports that were attempted
          ' are added to the zip list, and emails and photos are handled after each report.
          If bCont Then
            logtofile("Starting Report:" & sNewDOCX)
            DropNotificationFile(sCompany, _sFeedbackUser, "Starting " & Path.GetFileName(sNewDOCX) & " Report")
            ConvertSingleLineJSONtoDOCX(sLine, sTemplateDOCX, sNewDOCX, True)
            If _bGenPDF Then ConvertToPdf(sNewDOCX, Path.ChangeExtension(sNewDOCX, ".PDF"))
            DropNotificationFile(sCompany, _sFeedbackUser, Path.GetFileName(sNewDOCX) & " Report Generated")
            lListOfDOCs.Add(sNewDOCX)
            ExtractAnyEmails(sLine, sNewDOCX)
            CopyAnyPhotos(sLine, Path.GetDirectoryName(sNewDOCX))
          End If

        End If
      End If
    End While
    reader.Close()

    DropNotificationFile(sCompany, _sFeedbackUser, "All Reports Generated")
    logtofile("Reports Finished")
    'zip up a file if it is required to make a SharePoint upoad easier, 1 file 1 upload
    If sFinalCompiledDOCX <> "" And GetConfigSetting("ZIPEXPORTS") = "True" Or sCommonZIP <> "" Then
      If lListOfDOCs.Count > 1 Then
        If sCommonZIP = "" Then sCommonZIP = Path.GetDirectoryName(lListOfDOCs.First) & "\" & sFinalCompiledDOCX & ".ZIP"
        ZipAllExports(sCommonZIP, lListOfDOCs)
      End If

    End If
    Dim sMasterTemplate As String = GetMyDaldarixFormsFolder() & "\Templates\MasterTemplate.docx"
    ' Line-walking jobs are merged into appendix groups and get summary reports; other jobs are
    ' merged in descending name order when MasterTemplate.docx exists.
    If GetConfigSetting("DXFLINEWALKING") = "1" Or _sProject = "LineWalks" Then
      _gLineWalking = True
      iAddMasterDOCX = 1
      CompileMasterLineWalkingDocument(sExportFolder)
      GenerateSummaryFiles(sJFL, sExportFolder)
    Else

      ' In interactive mode the user can decline the merge, and the individual reports are always
      ' kept.
      If File.Exists(sMasterTemplate) Then
        Dim bDeleteIntermediateFiles As Boolean = True
        iAddMasterDOCX = 2
        Dim bDoOnIt As Boolean = True
        If _bAllowUserInteact Then
          bDeleteIntermediateFiles = False
          If Windows.Forms.MessageBox.Show("Compile master document?", "Console", Windows.Forms.MessageBoxButtons.YesNo, Windows.Forms.MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
            bDoOnIt = False
          End If
        End If
        If bDoOnIt Then
          GC.Collect()
          CompileMasterOrderedDocument(sExportFolder, bDeleteIntermediateFiles)
        End If
      End If
    End If
    If bNewCombineJFLCreated Then DeleteFile(sJFL) ' clear temp file up
    Return True
  End Function
  ''' <summary>
  ''' Appends the content of each file to one new document, in list order, and saves it as
  ''' sCompiledDOCX, writing a notification for each file.
  ''' </summary>
  Private Sub MergeListOfFiles(sCompiledDOCX As String, sFiles As List(Of String))
    Dim newSectionDoc As New Document()
    Dim sCompany As String = ExtractMasterCompanyName(GetMyDaldarixFolder)
    Dim sLastSuffix As String = ""
    Dim sSuffix As String = ""
    For Each sFILE As String In sFiles

      Dim sName As String = Path.GetFileName(sFILE)
      Dim newDoc As New Document()
      newDoc.LoadFromFile(sFILE)
      newSectionDoc.ImportContent(newDoc)
      DropNotificationFile(sCompany, _sFeedbackUser, "Merging " & sName)
    Next
    newSectionDoc.SaveToFile(sCompiledDOCX)
  End Sub
  ''' <summary>
  ''' Collects every .doc* file in the transfer-queue exports folder whose name contains a record's
  ''' _FOID and merges them in record order. Records without a _FOID are skipped, and it returns
  ''' False when no file matched.
  ''' </summary>
  Public Function MergeDocList(sJFL As String, sCompiledDOCX As String) As Boolean
    Dim sExportFolder As String = GetMyDaldarixFolder() & "\TransferQueue\exports"
    Dim sLines As String() = File.ReadAllLines(sJFL)
    Dim lListOfDOCs As New List(Of String)
    For Each sLine As String In sLines
      Dim sFOID As String = ExtractJSONfield("_FOID", sLine)
      If sFOID = "" Then Continue For
      ' The match is by substring, so a FOID contained in another FOID's name also picks up that
      ' report.
      Dim lFiles As String() = Directory.GetFiles(sExportFolder, "*" & sFOID & "*.doc*")
      logtofile("Adding " & sFOID & " count=" & lFiles.Count)
      For Each sFILE In lFiles
        lListOfDOCs.Add(sFILE)
      Next
    Next
    If lListOfDOCs.Count = 0 Then Return False
    logtofile("Merging " & lListOfDOCs.Count)
    MergeListOfFiles(sCompiledDOCX, lListOfDOCs)
    Return True
  End Function
  ''' <summary>
  ''' Appends a two-cell row: the description, and a placeholder for UpDateParagraphText. Photos and
  ''' sketches get "{IMAGE:name:200:}", a map gets the CartoMap image at size 200 cropped to its
  ''' middle 40%, and anything else gets "{name}".
  ''' </summary>
  Private Sub AddTableRow(t As Table, ByVal sFieldDesc As String, ByVal sFieldName As String, ByVal sFieldType As String)

    Dim _tableRow As TableRow = t.AddRow(2)
    Dim myParaName As Paragraph = _tableRow.Cells(0).AddParagraph
    myParaName.Text = sFieldDesc
    Dim myParaValue As Paragraph = _tableRow.Cells(1).AddParagraph
    If sFieldType = "Photo" Then
      myParaValue.Text = "{IMAGE:" & sFieldName & ":200:}"
    ElseIf sFieldType = "Sketch" Then
      myParaValue.Text = "{IMAGE:" & sFieldName & ":200:}"
    ElseIf sFieldType = "Map" Then
      myParaValue.Text = "{IMAGE:CartoMap:150:40:}"
    Else
      myParaValue.Text = "{" & sFieldName & "}"
    End If
  End Sub
  ''' <summary>
  ''' Takes a KJSON form wizard specification extracted from a JFL and creates a blank form from it
  ''' </summary>
  ''' <remarks></remarks>
  Public Function GenerateDOCX(ByVal sFORMPATH As String, ByVal sDOCX As String, Optional bWithUI As Boolean = True) As Boolean
    'sFORMPATH is the path to a single template for one company and one project.  Resides in c:\daldarix-user\forms\templates
    Dim sTemplateName As String = Path.GetFileNameWithoutExtension(sFORMPATH)
    ' Creates a blank form template from a form specification: a title paragraph plus one table
    ' row per field, built from Resources\Empty.docx. With UI, declining to overwrite an existing
    ' template returns True and keeps it, and declining to create a new one returns False.
    Directory.CreateDirectory(Path.GetDirectoryName(sDOCX))
    If bWithUI Then
      If File.Exists(sDOCX) Then
        If MessageBox.Show("Template '" & sTemplateName & "' exists, Overrite?", "K-Console", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then

        Else
          Return True
        End If
      Else
        If MessageBox.Show("Create '" & sTemplateName & "' form template", "K-Console", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then

        Else
          Return False
        End If
      End If
    Else
      'kill if exists now
      DeleteFile(sDOCX)
    End If
    ' The blank document must have a first paragraph and a first table in its last section,
    ' because the title and rows are written there without checks.
    Dim sBlankTemplate = GetMyDaldarixFolder() & "\Resources\Empty.docx"
    If Not File.Exists(sBlankTemplate) Then
      If bWithUI Then MessageBox.Show("Blank Template Document Missing")
      Return False
    End If
    Dim myDoc As New Document
    myDoc.LoadFromFile(sBlankTemplate)
    Dim mySection As Section = myDoc.Sections(myDoc.Sections.Count - 1)
    Dim ptr As Paragraph = mySection.Paragraphs(0)
    ptr.Text = sTemplateName
    Dim myTable As Table = myDoc.Sections(myDoc.Sections.Count - 1).Tables(0)
    Dim myReader As New StreamReader(sFORMPATH)
    While (True)
      Dim sLine As String = myReader.ReadLine
      If sLine Is Nothing Then Exit While
      Dim sName As String = ExtractJSONfield("FieldName", sLine)
      Dim sDesc As String = ExtractJSONfield("FieldDesc", sLine)
      Dim sType As String = ExtractJSONfield("FieldType", sLine)
      ' Any line mentioning "!PHOTO" is treated as a photo field, whatever its FieldType says.
      If sLine.Contains("!PHOTO") Then sType = "Photo"
      If sDesc = "" Then sDesc = sName
      If sName <> "" Then 'hide
        AddTableRow(myTable, sDesc, sName, sType)
      End If
    End While
    ' A location map row is always added last, after all field rows.
    AddTableRow(myTable, "Location", "", "Map")

    ' The blank's first table row is removed after the new rows are added, so only the generated
    ' rows remain.
    myTable.Rows.RemoveAt(0)
    myReader.Close()

    myDoc.SaveToFile(sDOCX)
    Return True
  End Function

  ''' <summary>
  ''' Looks at all doc files compile the text of them all into a single word document.
  ''' </summary>
  ''' <param name="sFolder"></param>
  ''' <param name="bDelIndividuals"></param>
  ''' <remarks></remarks>
  Private Sub CompileMasterOrderedDocument(ByVal sFolder As String, bDelIndividuals As Boolean)
    ' Merges every .docx in the folder, in descending file-name order, into a copy of
    ' MasterTemplate.docx saved as Complete.docx. When bDelIndividuals is set, each merged report
    ' is deleted.
    Dim sCompiledDOCXName As String = sFolder & "\Complete.docx"
    ' The old Complete.docx is deleted before the folder is listed, and the template is copied to
    ' that name afterwards, so the master document is never merged into itself.
    DeleteFile(sCompiledDOCXName)
    Dim files As String() = Directory.GetFiles(sFolder, "*.docx")
    Dim lExportListToDo As New List(Of String)
    lExportListToDo.AddRange(files)
    ' Sorting and then reversing gives descending order, so "B_2.docx" comes before "A_1.docx".
    lExportListToDo.Sort()
    lExportListToDo.Reverse()
    Dim sMasterTemplate As String = GetMyDaldarixFormsFolder() & "\Templates\MasterTemplate.docx"
    File.Copy(sMasterTemplate, sCompiledDOCXName, True)
    Dim mdk As New Document
    mdk.LoadFromFile(sCompiledDOCXName)
    Dim sLastSuffix As String = ""
    Dim sSuffix As String = ""
    For Each file In lExportListToDo
      Dim sName As String = Path.GetFileName(file)
      Dim newDoc As New Document()
      newDoc.LoadFromFile(file)
      mdk.ImportContent(newDoc)
      If bDelIndividuals Then DeleteFile(file)
    Next
    mdk.SaveToFile(sCompiledDOCXName)
  End Sub
  ''' <summary>
  ''' Merges reports in ascending file-name order and groups them by the text before the first "_".
  ''' Each new group after the first starts a section headed "Appendix - &lt;prefix&gt;". Files
  ''' without "_" are neither merged nor deleted.
  ''' </summary>
  Private Sub CompileMasterLineWalkingDocument(ByVal sFolder As String)
    Dim sCompiledDOCXName As String = sFolder & "\Complete.docx"
    DeleteFile(sCompiledDOCXName)
    Dim files As String() = Directory.GetFiles(sFolder, "*.docx")
    Dim lExportListToDo As New List(Of String)
    lExportListToDo.AddRange(files)
    lExportListToDo.Sort()
    Dim sMasterTemplate As String = GetMyDaldarixFormsFolder() & "\Templates\MasterTemplate.docx"
    File.Copy(sMasterTemplate, sCompiledDOCXName, True)
    Dim mdk As New Document
    mdk.LoadFromFile(sCompiledDOCXName)
    If mdk.Sections.Count = 0 Then mdk.AddSection()
    Dim sLastSuffix As String = ""
    Dim sSuffix As String = ""
    Dim iIndexForTabs As Integer = 0
    For Each file In lExportListToDo
      Dim sName As String = Path.GetFileName(file)
      If sName.Contains("_") Then
        sSuffix = getCSVField(0, sName, "_")
      Else
        sSuffix = ""
      End If
      If sSuffix <> "" Then 'should always be true while we still aint sorted
        ' A section is only added when the prefix changes and a previous group exists, so the
        ' first group shares the master's opening section.
        If sLastSuffix <> sSuffix Then
          If sLastSuffix <> "" Then
            'title page for this bit
            mdk.AddSection.AddParagraph.AppendText("Appendix - " & sSuffix)
            iIndexForTabs = 0
          End If
        End If
        Dim newDoc As New Document()
        newDoc.LoadFromFile(file)
        mdk.ImportContent(newDoc)
        DeleteFile(file)
      End If
      sLastSuffix = sSuffix
    Next
    mdk.SaveToFile(sCompiledDOCXName)
  End Sub
  ''' <summary>
  ''' Loads sTemplate, removes one table by section and table index, and saves to sDOCX. The source
  ''' and destination may be different files.
  ''' </summary>
  Private Sub RemoveTableFromDOCX(ByVal sTemplate As String, sDOCX As String, iSection As Integer, iTable As Integer)
    Dim myDOCX As New Document
    myDOCX.LoadFromFile(sTemplate)
    myDOCX.Sections(iSection).Tables.RemoveAt(iTable)
    myDOCX.SaveToFile(sDOCX)
  End Sub
  Private Function mkLink(ByVal sValue As String) As String
    Dim sLINKS As String = "http://images.example/brirera/images/" & sValue
    Return sLINKS
  End Function
  ''' <summary>
  ''' Shortens a photo name for link text using dash fields 1–3 with "Photo" and ".JPG" removed:
  ''' "H-12-34-Photo1.JPG" becomes "12-34-1".
  ''' </summary>
  Private Function ShortenName(ByVal svalue As String) As String
    Dim sp1 As String = getCSVField(1, svalue, "-")
    Dim sp2 As String = getCSVField(2, svalue, "-")
    Dim sp3 As String = getCSVField(3, svalue, "-")
    Dim sReturn As String = sp1 & "-" & sp2 & "-" & sp3.Replace("Photo", "").Replace(".JPG", "")
    Return sReturn
  End Function
  ''' <summary>
  ''' Vertically merges one column of a table, working from a temp.docx copy of the final file. Any
  ''' iEnd other than 1 is replaced by the last row index, so a call with -1 merges from iStart to
  ''' the bottom.
  ''' </summary>
  Private Sub MergeTableCellstoDOCX(ByVal sFinalDOCX As String, iSection As Integer, iTable As Integer, iCol As Integer, iStart As Integer, iEnd As Integer)
    'rows 1 -5 merge 4 of the rows to row 2

    Dim sTemp As String = Path.GetDirectoryName(sFinalDOCX) & "\temp.docx"
    CopyFile(sFinalDOCX, sTemp)
    Dim myDoc As New Document()
    myDoc.LoadFromFile(sTemp)
    Dim pcDataTablePage1 As Table = myDoc.Sections(iSection).Tables(iTable)
    If iEnd - 1 <> 0 Then
      iEnd = pcDataTablePage1.Rows.Count - 1

    End If
    pcDataTablePage1.ApplyVerticalMerge(iCol, iStart, iEnd)
    myDoc.SaveToFile(sFinalDOCX)
  End Sub
  ''' <summary>
  ''' Adds one hyperlinked paragraph per photo name, splitting "+"-joined names; each link goes to
  ''' the fixed image base with the name added and shows the shortened name.
  ''' </summary>
  Private Sub AddMultipleHyperLinks(c As TableCell, ByVal sValue As String)
    If Not sValue.Contains("+") Then
      c.AddParagraph.AppendHyperlink(mkLink(sValue), ShortenName(sValue), HyperlinkType.WebLink)
    Else
      Dim sComps As String() = sValue.Split("+"c)
      For Each sComp In sComps
        c.AddParagraph.AppendHyperlink(mkLink(sComp), ShortenName(sComp), HyperlinkType.WebLink)
      Next
    End If
  End Sub
  'can pipe out charactertistic summaries as well
  Private Sub ConvertTabletoDOCX(ByVal sRPT As String, ByVal sTemplate As String, ByVal sDOCX As String, iSection As Integer, iTable As Integer)
    ' Appends one table row per CSV line to the given table, then deletes the row that was last
    ' before appending, which is the template's placeholder row. Values containing ".JPG" become
    ' links. If the table index does not exist, the template is saved unchanged.
    Dim myDoc As New Document
    myDoc.LoadFromFile(sTemplate)
    Dim lCSV As List(Of String) = ReadAllLines(sRPT)
    'add a table
    If myDoc.Sections(iSection).Tables.Count > iTable Then
      Dim myTable As Table = myDoc.Sections(iSection).Tables(iTable)
      Dim iRowCount As Integer = myTable.Rows.Count
      'ok, now add the rows
      For Each Srow In lCSV
        Dim _tableRow As TableRow = myTable.AddRow(True)
        For i As Integer = 0 To _tableRow.Cells.Count - 1
          ' Cells are filled by comma position, so a value containing a comma would shift the
          ' following columns; ExtractESBhazardAsTable strips commas for this reason.
          Dim sValue As String = getCSVField(i, Srow, ",")
          If sValue.Contains(".JPG") Then
            AddMultipleHyperLinks(_tableRow.Cells(i), sValue)
          Else
            _tableRow.Cells(i).AddParagraph.Text = getCSVField(i, Srow, ",")
          End If
        Next
      Next
      ' iRowCount was taken before appending, so index iRowCount-1 is the original last row and
      ' not a data row.
      myTable.Rows.RemoveAt(iRowCount - 1)
    End If
    myDoc.SaveToFile(sDOCX)
  End Sub
  ''' <summary>
  ''' Removes blank spacing paragraphs from each section. Leading paragraphs up to the first
  ''' non-paragraph element are deleted, and after that every run of consecutive paragraphs is cut
  ''' down to its first one. The result overwrites sFinalDOCX, using temp.docx as the source.
  ''' </summary>
  Private Sub RemoveDoubleSpacing(sFinalDOCX As String)
    'fodder to remove the extract line between paragraphs.  
    'can not remove the first line between page transitions so in any case the order of things are
    'first paragraph appended text .  thats the loop
    'always remove the second line
    'if the second line is not there then get outta there
    Dim sTemp As String = Path.GetDirectoryName(sFinalDOCX) & "\temp.docx"
    CopyFile(sFinalDOCX, sTemp)

    Dim myDoc As New Document()
    myDoc.LoadFromFile(sTemp)
    For Each sct As Section In myDoc.Sections
      Dim iSectIdx As Integer = 0
      Dim bFirstPlaceholder As Boolean = True
      While iSectIdx < sct.Body.ChildObjects.Count
        Try
          ' With Option Strict Off, a table or other non-paragraph element fails this conversion.
          ' The exception ends the leading-removal phase, which is how the first table is
          ' detected.
          Dim p As Paragraph = sct.Body.ChildObjects(iSectIdx)
          If bFirstPlaceholder Then
            sct.Paragraphs.Remove(p)
            iSectIdx -= 1
          Else
            ' The index is stepped back after each removal so the same paragraph is checked again
            ' against its new next sibling. A last paragraph with no sibling raises an exception
            ' that is caught, and the loop moves on.
            If p.NextSibling.DocumentObjectType = Spire.Doc.Documents.DocumentObjectType.Paragraph Then
              Dim n As Paragraph = p.NextSibling
              sct.Paragraphs.Remove(n)
              iSectIdx -= 1
            End If
          End If
        Catch ex As Exception
          bFirstPlaceholder = False

        End Try
        iSectIdx += 1
      End While
    Next
    myDoc.SaveToFile(sFinalDOCX)

  End Sub
  ''' <summary>
  ''' Given a JFL file of locations create a quick total count for specific items.  
  ''' </summary>
  ''' <param name="sJFL"></param>
  ''' <param name="sTemplateDOCX"></param>
  ''' <param name="sExportFolder"></param>
  ''' <remarks></remarks>
  Private Function GenerateMarkerPostSummary(ByVal sJFL As String, ByVal sTemplateDOCX As String, ByVal sExportFolder As String) As Integer
    Dim iCount As Integer = 0 'determines if there is anythign to count.
    Dim sTempCSV As String = Path.GetDirectoryName(sJFL) & "\MarkerPostSummary.sum"
    Dim myReader As New StreamReader(sJFL)
    ' Grid rows are Missing, four "Poor" checks, Total requiring action and Total posts; columns
    ' are CP, M4, AMP and Other. The grid is written row by row to a CSV that fills the template's
    ' first table.
    Dim iGrid(6, 4) As Integer
    Dim iType As Integer
    While (True)
      Dim sLine As String = myReader.ReadLine
      If sLine Is Nothing Then Exit While
      Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
      If sClass.StartsWith("MarkerPost") Then
        Dim bNewItem As Boolean = True
        Dim bNewTotal As Boolean = False
        ' A later match wins, so a class containing both "CP" and "Other" counts as Other. A class
        ' matching none keeps the previous record's column.
        If sClass.Contains("CP") Then iType = 0
        If sClass.Contains("M4") Then iType = 1
        If sClass.Contains("AMP") Then iType = 2
        If sClass.Contains("Other") Then iType = 3
        ' Missing posts are counted only in row 0 and not in the post total. A present M4 post
        ' with poor condition and poor plate adds 1 to rows 1, 4, 5 and 6 of column 1.
        If ExtractJSONfield("Present", sLine) = "No" Then
          iGrid(0, iType) += 1
          bNewItem = False
        Else

          If ExtractJSONfield("PostCondition", sLine) = "Poor" Then iGrid(1, iType) += 1 : bNewTotal = True
          If ExtractJSONfield("PostVerticality", sLine) = "Poor" Then iGrid(2, iType) += 1 : bNewTotal = True
          If ExtractJSONfield("PostVisibility", sLine) = "Poor" Then iGrid(3, iType) += 1 : bNewTotal = True
          If ExtractJSONfield("PlateCondition", sLine) = "Poor" Then iGrid(4, iType) += 1 : bNewTotal = True
        End If
        If bNewItem Then iGrid(6, iType) += 1

        If bNewTotal Then iGrid(5, iType) += 1
      End If
    End While
    myReader.Close()

    'write a bucnch out
    Dim myWriter As New StreamWriter(sTempCSV)
    For iRow = 0 To 6

      Dim sNewRow As String = ""
      If iRow = 0 Then sNewRow = "Post Missing,"
      If iRow = 1 Then sNewRow = "Poor Post Condition,"
      If iRow = 2 Then sNewRow = "Poor Post Verticality,"
      If iRow = 3 Then sNewRow = "Poor Post Visibility,"
      If iRow = 4 Then sNewRow = "Poor Plate Condition,"
      If iRow = 5 Then sNewRow = "Total Requiring Action,"
      If iRow = 6 Then sNewRow = "Total Number of Posts,"
      For iCOL = 0 To 3
        sNewRow &= iGrid(iRow, iCOL) & ","
      Next

      myWriter.WriteLine(sNewRow)
    Next
    myWriter.Close()

    Dim sExportDocX As String = sExportFolder & "\" & Path.GetFileName(sTemplateDOCX)
    ConvertTabletoDOCX(sTempCSV, sTemplateDOCX, sExportDocX, 0, 0)

    Return iCount

  End Function
  ''' <summary>
  ''' Lists RD8K records with shallow depth to a CSV and puts it into the template's first table.
  ''' Depth 0.7 is "Warning", 0.5 is "Alert", and 0.95 or an empty depth is left out. Each row holds
  ''' X, Y to one decimal, the severity, the depth, the third FOID part and the strip map number.
  ''' </summary>
  Private Function GenerateDepthOfCoverReport(ByVal sJFL As String, ByVal sTemplateDOCX As String, ByVal sExportFolder As String) As Integer

    Dim iCount As Integer = 0 'determines if there is anythign to count.
    Dim sTempCSV As String = Path.GetDirectoryName(sJFL) & "\DepthOfCoverExceptionReport.sum"
    Dim myReader As New StreamReader(sJFL)
    Dim myWriter As New StreamWriter(sTempCSV)
    While (True)
      Dim sLine As String = myReader.ReadLine
      If sLine Is Nothing Then Exit While
      Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
      If sClass = "RD8K" Then
        Dim sGEOM As String = ExtractJSONfield("_GEOM", sLine)
        Dim Lok As dPT3d = WKTtoPT(sGEOM)
        Dim sDepth As String = ExtractJSONfield("Depth", sLine)
        Dim sSTMMapNO As String = ExtractJSONfield("_FOID", sLine)
        Dim sMapNO As String = ExtractJSONfield("StripMapNo", sLine)
        sSTMMapNO = getCSVField(2, sSTMMapNO, "-")

        Dim sSeverity As String = ""
        If sDepth <> "" Then
          Dim dDepth As Double = ToDouble(sDepth)
          ' The Alert check runs second, so any depth below 0.6 ends up as Alert instead of
          ' Warning.
          If dDepth < 0.9 Then sSeverity = "Warning"
          If dDepth < 0.6 Then sSeverity = "Alert"
        End If
        If sSeverity <> "" Then
          Dim sLine2 As String = Lok.X.ToString("0.0") & "," & Lok.Y.ToString("0.0") & "," & sSeverity & "," & sDepth & "," & sSTMMapNO & "," & sMapNO
          myWriter.WriteLine(sLine2)
        End If

      End If
    End While

    myReader.Close()
    myWriter.Close()

    Dim sExportDocX As String = sExportFolder & "\" & Path.GetFileName(sTemplateDOCX)
    ConvertTabletoDOCX(sTempCSV, sTemplateDOCX, sExportDocX, 0, 0)

    Return iCount
  End Function
  ''' <summary>
  ''' Lists every MarkerPost record with Present "No" as X, Y, class, third FOID part and strip map
  ''' number, and puts the rows into the template's first table.
  ''' </summary>
  Private Function GenerateMissingMarkerPostSummary(ByVal sJFL As String, ByVal sTemplateDOCX As String, ByVal sExportFolder As String) As Integer
    Dim iCount As Integer = 0 'determines if there is anythign to count.
    Dim sTempCSV As String = Path.GetDirectoryName(sJFL) & "\MissingMarkerPostSummary.sum"
    Dim myReader As New StreamReader(sJFL)
    Dim myWriter As New StreamWriter(sTempCSV)
    While (True)
      Dim sLine As String = myReader.ReadLine
      If sLine Is Nothing Then Exit While
      Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
      If sClass.StartsWith("MarkerPost") Then
        If ExtractJSONfield("Present", sLine) = "No" Then
          Dim sGEOM As String = ExtractJSONfield("_GEOM", sLine)
          Dim Lok As dPT3d = WKTtoPT(sGEOM)
          Dim sMapNO As String = ExtractJSONfield("StripMapNo", sLine)
          Dim sSTMMapNO As String = ExtractJSONfield("_FOID", sLine)
          sSTMMapNO = getCSVField(2, sSTMMapNO, "-")
          Dim sLine2 As String = Lok.X.ToString("0.0") & "," & Lok.Y.ToString("0.0") & "," & sClass & "," & sSTMMapNO & "," & sMapNO
          myWriter.WriteLine(sLine2)
        End If

      End If
    End While

    myReader.Close()
    myWriter.Close()

    Dim sExportDocX As String = sExportFolder & "\" & Path.GetFileName(sTemplateDOCX)
    ConvertTabletoDOCX(sTempCSV, sTemplateDOCX, sExportDocX, 0, 0)

    Return iCount
  End Function
  ''' <summary>
  ''' Used to produced typical summary files for MV Hazards.  Quite specific
  ''' </summary>
  ''' <param name="sJFL"></param>
  ''' <param name="sExportFolder"></param>
  ''' <returns>Returns True if there is anythng to display</returns>
  ''' <remarks></remarks>
  Private Function GenerateSummaryFiles(ByVal sJFL As String, sExportFolder As String) As Boolean
    ' Runs each summary report whose template exists in the Templates folder, writing each output
    ' under its template's file name in the export folder.
    Dim bGeneratedAnything As Boolean
    Dim sTemplateDOCX As String = GetMyDaldarixFormsFolder() & "\Templates\DepthOfCoverExceptionReport.docx"
    If File.Exists(sTemplateDOCX) Then
      If GenerateDepthOfCoverReport(sJFL, sTemplateDOCX, sExportFolder) > 0 Then bGeneratedAnything = True
    End If
    sTemplateDOCX = GetMyDaldarixFormsFolder() & "\Templates\MarkerPostSummary.docx"
    If File.Exists(sTemplateDOCX) Then
      If GenerateMarkerPostSummary(sJFL, sTemplateDOCX, sExportFolder) > 0 Then bGeneratedAnything = True
    End If
    sTemplateDOCX = GetMyDaldarixFormsFolder() & "\Templates\MissingMarkerPostSummary.docx"
    If File.Exists(sTemplateDOCX) Then
      If GenerateMissingMarkerPostSummary(sJFL, sTemplateDOCX, sExportFolder) > 0 Then bGeneratedAnything = True
    End If
    Return bGeneratedAnything
  End Function
  ''' <summary>
  ''' Used to determine what is on the correct FL to specify in a report via the DSO Standards.
  ''' </summary>
  ''' <param name="sName"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function FindFunctionalLocation(sName As String) As String
    ' Finds the functional location for a hazard name in a standards CSV: rows starting with "MV
    ' Hazard" are matched on column 3 and column 2 is returned. Fixed marker strings are returned
    ' when the file or the entry is missing.
    Dim sStandardsFolder As String = GetMyDaldarixFolder() & "\WebData\BRIRERA\OCR korec template.csv"
    If Not File.Exists(sStandardsFolder) Then Return "No FL File"
    Dim lLInes() As String = File.ReadAllLines(sStandardsFolder)
    For Each slIne In lLInes
      If slIne.StartsWith("MV Hazard") Then
        If getCSVField(3, slIne, ",") = sName Then
          Return getCSVField(2, slIne, ",")
        End If
      End If
    Next
    Return "No FL Entry"
  End Function
  ''' <summary>
  ''' Builds the job header values into the report header tables
  ''' </summary>
  ''' <param name="sJFL"></param>
  ''' <param name="sFinalDOCX"></param>
  ''' <remarks></remarks>
  Private Sub ExtractBRIRERAJobHeaderAsTable(ByVal sJFL As String, ByVal sFinalDOCX As String, sReportContains As String)
    ' Fills the header tables with values from the job line, which must be the first line of the
    ' JFL. JobDefaults "a+b+c+Order=123" gives patrol order "123". The header is rendered from a
    ' temp.docx copy back into sFinalDOCX.
    Dim sLines() As String = File.ReadAllLines(sJFL)
    Dim sJobLine As String = sLines(0)
    Dim sHazardName As String = ExtractJSONfield("NAME", sJobLine).Replace("MV Hazard", "").Trim
    Dim sUser As String = ExtractJSONfield("USER", sJobLine)

    Dim sJobDefaults As String = ExtractJSONfield("JobDefaults", sJobLine)
    Dim sPatrolOrderVal As String = ""
    If sJobDefaults <> "" Then
      Dim sPatrolOrder As String = getCSVField(3, sJobDefaults, "+")
      sPatrolOrderVal = getCSVField(1, sPatrolOrder, "=")
    End If
    Dim sFLVAL As String = FindFunctionalLocation(sHazardName)

    Dim sTarget As String = ExportHelper.mkJSONpair("PatrolOrderNum", sPatrolOrderVal)
    sTarget &= "," & ExportHelper.mkJSONpair("MVFL", sFLVAL)
    sTarget &= "," & ExportHelper.mkJSONpair("JobName", sHazardName)
    sTarget &= "," & ExportHelper.mkJSONpair("Patroller", sUser)
    sTarget &= "," & ExportHelper.mkJSONpair("DATE", StandardDate(Date.Now, False))
    sTarget &= "," & ExportHelper.mkJSONpair("APPVER", "1.06")
    sTarget &= "," & ExportHelper.mkJSONpair("REPORTSUM", sReportContains)
    Dim sTemp As String = Path.GetDirectoryName(sFinalDOCX) & "\temp.docx"
    CopyFile(sFinalDOCX, sTemp)
    ConvertSingleLineJSONtoHeader(sTarget, sTemp, sFinalDOCX)
  End Sub
  ''' <summary>
  ''' Returns the first line whose _FOID equals sFOID exactly, or an empty string, which makes every
  ''' "P:" field of that row empty.
  ''' </summary>
  Private Function FindFOID(ByVal sLines() As String, ByVal sFOID As String) As String
    For Each sLIne In sLines
      Dim sThisFOID As String = ExtractJSONfield("_FOID", sLIne)
      If sFOID = sThisFOID Then Return sLIne
    Next
    Return ""
  End Function
  ''' <summary>
  ''' Aimed as strongly typed templated for MV Hazaard location types.  Extracts the relevant hazard
  ''' Associates Related objects to it based on parameters assigned .
  ''' If any related object is fed into it then they are added in too.
  ''' </summary>
  ''' <param name="sJFL"></param>
  ''' <param name="sFinalDOCX"></param>
  ''' <param name="iTable"></param>
  ''' <param name="sHazard"></param>
  ''' <param name="sFieldList"></param>
  ''' <returns></returns>
  ''' <remarks> Create Template JSON for each JOB element example
  '''  "TEMPLATE_{JOB}":"FIELDH,C:STM.SUB(Flow,RainFlow),T:Seal,#12",
  '''   "TEMPLATE_{HAZARDINCIDENT}":"FIELD1,FIELD2,T:Photo",
  '''   "TEMPLATE_{RELATION}":"<<T::FOID>",
  '''   "TEMPLATE_{RELATION2}":"ENCODE(<<T::FOID>>)",
  '''   "TEMPLATE_{INCIDENTLOCATION}":"X,Y",
  '''  </remarks>
  Private Function ExtractESBhazardAsTable(sJFL As String, sFinalDOCX As String, iSection As Integer, iTable As Integer, sHazard As String, sFieldList As String, sFilter As String, Optional bOKToProcess As Boolean = True) As Integer
    ' Writes one CSV row per record of class sHazard (case-insensitive) into section.txt, then
    ' fills the chosen table or removes it if there are no rows. Returns the row count, which is 0
    ' whenever the table was removed. Fields with "P:" come from the parent hazard record, found
    ' through HazardID.
    Dim sExportCSV As String = Path.GetDirectoryName(sFinalDOCX) & "\section.txt"
    'table name will be the first field in the field list.   mod T1, 1-100 pico tower etc
    Dim sLines() As String = File.ReadAllLines(sJFL)

    Dim sRelatedValue As String = ""
    Dim iRowCount As Integer = 0
    Dim mySWriter As New StreamWriter(sExportCSV)
    Dim bSkipBLank As Boolean = False
    For Each sLine As String In sLines
      Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
      ' Hazard records are remembered as they go past, so a child that follows its parent usually
      ' finds it without a search.
      If sClass = "BRIRERA Hazard" Then
        'get first class and set the realted value
        sRelatedValue = sLine
      ElseIf sClass.ToUpper = sHazard.ToUpper Then
        ' The filter is a plain substring test on the raw line, such as Access:"No", so it only
        ' matches the exact way the JSON is written.
        If sFilter <> "" Then
          If Not sLine.Contains(sFilter) Then
            'does not fit the filter, bail out
            Continue For
          End If
        End If
        ' An empty HazardID clears the parent, and a different one starts a search of the whole
        ' file by _FOID; a matching cached parent is reused.
        Dim sThisRelFOID As String = ExtractJSONfield("HazardID", sLine)
        If sThisRelFOID = "" Then
          sRelatedValue = ""
        Else
          If ExtractJSONfield("_FOID", sRelatedValue) <> sThisRelFOID Then sRelatedValue = FindFOID(sLines, sThisRelFOID)
        End If
        Dim lFields() As String = sFieldList.Split(","c)
        Dim sReportRow As String = ""
        For Each sF As String In lFields
          Dim sThisline As String = sLine
          Dim sVal As String = ""
          If sF.StartsWith("P:") Then
            sThisline = sRelatedValue
            sF = sF.Substring(2)
          End If

          'overrides for TABLE specific triggers
          sVal = ExtractJSONfield(sF, sThisline)


          'special cases 
          If sF.StartsWith("Photo") Then
            ' Any field starting with "Photo" is replaced by Photo1–Photo3 joined with "+",
            ' leaving out "NA" and empty values; ConvertTabletoDOCX turns these into separate
            ' links.
            Dim sP1 As String = ExtractJSONfield("Photo1", sThisline)
            If sP1 = "NA" Then sP1 = ""
            Dim sP2 As String = ExtractJSONfield("Photo2", sThisline)
            If sP2 = "NA" Then sP2 = ""
            Dim sP3 As String = ExtractJSONfield("Photo3", sThisline)
            If sP3 = "NA" Then sP3 = ""

            sVal = sP1
            If sP2 <> "" Then sVal &= "+" & sP2
            If sP3 <> "" Then sVal &= "+" & sP3

          ElseIf sVal.Contains("|") Then
            ' Pipe values are only cut down in columns whose name contains "Code"; other columns
            ' keep the full stored text.
            If sF.Contains("Code") Then sVal = getCSVField(0, sVal, "|")
          ElseIf sF.StartsWith("#") Then
            sVal = sF.Substring(1)
            ' "#12" prints the literal "12" on the first row only. Later rows are blank and the
            ' column is merged vertically afterwards, so one cell spans all rows.
            If sF = "#12" And iRowCount > 0 Then
              sVal = ""
              bSkipBLank = True
            End If
          ElseIf sF = "X" Or sF = "Y" Then
            ' X and Y come from the _GEOM point rounded to whole units.
            sVal = ExtractJSONfield("_GEOM", sThisline)
            Dim p3 As dPT3d = New dPT3d(sVal)
            If sF = "X" Then sVal = p3.X.ToString("0")
            If sF = "Y" Then sVal = p3.Y.ToString("0")
          End If
          ' Commas are stripped because the row is comma-joined and split again by position when
          ' the table is filled.
          sVal = sVal.Replace(",", "")
          sReportRow &= sVal & ","
        Next
        iRowCount += 1

        mySWriter.WriteLine(sReportRow)
      End If
    Next
    mySWriter.Close()
    Dim sTemp As String = Path.GetDirectoryName(sFinalDOCX) & "\temp.docx"
    CopyFile(sFinalDOCX, sTemp)
    ' With bOKToProcess False the table is removed even if rows exist, and 0 is returned, so the
    ' section counts treat it as empty.
    If iRowCount > 0 And bOKToProcess Then
      ConvertTabletoDOCX(sExportCSV, sTemp, sFinalDOCX, iSection, iTable)
      If bSkipBLank Then
        MergeTableCellstoDOCX(sFinalDOCX, iSection, iTable, 0, 1, -1)
      End If
    Else
      RemoveTableFromDOCX(sTemp, sFinalDOCX, iSection, iTable)
      iRowCount = 0
    End If
    Return iRowCount
  End Function
  ''' <summary>
  ''' Remove all tables from a section Needing to do for the hazard summary set
  ''' </summary>
  ''' <param name="sFinalDOCX"></param>
  ''' <param name="iSection"></param>
  ''' <remarks></remarks>
  Private Sub RemoveDOCXSection(sFinalDOCX As String, iSection As Integer)
    ' Removes one whole section by index. Later sections move down one place, so callers remove
    ' from the highest index first.
    Dim sTemp As String = Path.GetDirectoryName(sFinalDOCX) & "\temp.docx"
    CopyFile(sFinalDOCX, sTemp)
    Dim mYd As New Document
    mYd.LoadFromFile(sTemp)
    mYd.Sections.RemoveAt(iSection)
    mYd.SaveToFile(sFinalDOCX)
  End Sub
  ''' <summary>
  ''' Appends a line of text to a section
  ''' </summary>
  ''' <param name="sFinalDOCX"></param>
  ''' <param name="iSection"></param>
  ''' <remarks></remarks>
  Private Sub AddTextToSection(sFinalDOCX As String, iSection As Integer, ByVal sText As String)
    ' Adds a paragraph of text at the end of the given section, working from the shared temp.docx
    ' copy like the other editing helpers. These helpers overwrite the same temp file, so they
    ' must run one after another.
    Dim sTemp As String = Path.GetDirectoryName(sFinalDOCX) & "\temp.docx"
    CopyFile(sFinalDOCX, sTemp)
    Dim mYd As New Document
    mYd.LoadFromFile(sTemp)
    mYd.Sections(iSection).AddParagraph.AppendText(sText)
    mYd.SaveToFile(sFinalDOCX)
  End Sub
  ''' <summary>
  ''' Runs LibreOffice's --convert-to pdf and passes only the PDF's folder, so the output name comes
  ''' from the DOCX's base name and not from sPDF. It returns True without checking the result.
  ''' </summary>
  Public Function ConvertToPdf(ByVal sDOCX As String, sPDF As String) As Boolean
    Dim sConv As String = "C:\Program Files\LibreOffice\program\soffice.exe"
    Dim sOPTS As String = String.Format("--convert-to pdf ""{0}"" --outdir ""{1}""", sDOCX, Path.GetDirectoryName(sPDF))
    StartNewApp(sConv, sOPTS, True, True, False)
    Return True
  End Function
  ''' <summary>
  ''' Renders the first page of a PDF to a PNG with Spire.Pdf.
  ''' </summary>
  Public Function ConvertToPdf2(ByVal sPDF As String, sPNG As String) As Boolean
    Dim myDoc As New Spire.Pdf.PdfDocument(sPDF)
    myDoc.SaveAsImage(0).Save(sPNG, System.Drawing.Imaging.ImageFormat.Png)
    Return True
  End Function
  ''' <summary>
  ''' Builds the combined hazard report from a template and converts it to PDF
  ''' </summary>
  ''' <param name="sJFL"></param>
  ''' <param name="sTemplateDOCX"></param>
  ''' <param name="sFinalDOCX"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ConvertJFLtoBRIRERACombined(ByVal sJFL As String, ByVal sTemplateDOCX As String, ByVal sFinalDOCX As String) As Boolean

    ' Builds the combined hazard report: it copies the template to sFinalDOCX, fills each hazard
    ' table, removes empty sections, fills the header, tidies spacing and writes a PDF. When the
    ' template name contains "Inventory", the crew Replace Pole table is removed and the
    ' replacement section is not filled.
    Dim bIncludeNonSimpleHazards As Boolean = False
    CopyFile(sTemplateDOCX, sFinalDOCX)
    If sTemplateDOCX.Contains("Inventory") Then bIncludeNonSimpleHazards = True
    'CURRENT CREW HAZARDS
    Dim iCrewCount As Integer = 0
    ' Tables in each section are filled from the highest index down, so a table removed for having
    ' no rows does not change the index of one still waiting to be filled.
    iCrewCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 10, "BRIRERA High Exposure Pole", "#12,X,Y,Comments,Photo1+Photo2+Photo3,PoleNumber,Access,NoAccessReason", "Access:""No""")
    ' The same class appears again later for section 3, split by the ScantrepoPole filter, so each
    ' pole lands in exactly one of the two tables.
    iCrewCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 9, "Replace Pole", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,ScantrepoPole,ReplacementPoleCode,XarmDesc,DiscOrPin,InsulatorQuantity", "ScantrepoPole:""No""", Not bIncludeNonSimpleHazards)
    iCrewCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 8, "Others", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,OtherAction", "")
    iCrewCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 7, "LV Run Through", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3", "")
    iCrewCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 6, "Damaged Conductor", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,ConductorSolution,ConductorType,RepairConductor,MetresToRepair", "")
    iCrewCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 5, "Bad ground clearance", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,ClearanceSolution,Pole Code,Refer EO", "")
    iCrewCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 4, "Very badly leaning pole", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,LeaningPoleSolution", "")
    iCrewCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 3, "Badly shattered insulators", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,DiscOrPin,NumDamaged", "")
    iCrewCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 2, "Broken Stay", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,StaySolution", "")
    iCrewCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 1, "Broken Bind", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,Conductor Type", "")
    iCrewCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 0, "Broken Cross Arm", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,XarmDesc,DiscOrPin,InsulatorQuantity", "")

    'Engineering Office Hazards
    Dim iEOCount As Integer = 0
    ' The engineering office section uses its own field lists; for example the Unrecorded Pole
    ' table has no coordinates or photos.
    iEOCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 1, 2, "Unrecorded Pole", "HazardNum,P:HazardCode,PoleDuty,PoleCode,Conductor,Phase,Comments", "")
    iEOCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 1, 1, "Unrecorded Networks", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,NetworkType,MPRN,RMNumber", "")
    iEOCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 1, 0, "Building conflict", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,SpanCount,BuildingType,OtherBuildingType", "")

    'Timber Contractor Hazards
    Dim iTimbercount As Integer = 0
    iTimbercount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 2, 0, "Dangerous Timber", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,Timber Metres,Plantation,Owner,Name", "")

    Dim iScantrepoCount As Integer = 0
    If Not bIncludeNonSimpleHazards Then iScantrepoCount += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 3, 0, "Replace Pole", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,ScantrepoPole,ReplacementPoleCode,XarmDesc,DiscOrPin,InsulatorQuantity", "ScantrepoPole:""Yes""")

    Dim sReport As String = ""
    If iCrewCount > 0 Then sReport &= "Crew,"
    If iEOCount > 0 Then sReport &= " EO,"
    If iTimbercount > 0 Then sReport &= " Timber,"
    If iScantrepoCount > 0 Then sReport &= " Scantrepo,"
    sReport = sReport.Trim(","c)
    ' Empty sections are removed from the highest index down, so each earlier index still points
    ' at its intended section.
    If iScantrepoCount = 0 Then RemoveDOCXSection(sFinalDOCX, 3)
    If iTimbercount = 0 Then RemoveDOCXSection(sFinalDOCX, 2)
    If iEOCount = 0 Then RemoveDOCXSection(sFinalDOCX, 1)
    If iCrewCount = 0 And (iEOCount + iTimbercount + iScantrepoCount) > 0 Then RemoveDOCXSection(sFinalDOCX, 0) 'if all are 0 then dont remove the last section

    ' The header is filled after sections are removed; sReport lists the non-empty groups, for
    ' example "Crew, EO".
    ExtractBRIRERAJobHeaderAsTable(sJFL, sFinalDOCX, sReport)
    'ok in this case remove double spaces in teh output document
    RemoveDoubleSpacing(sFinalDOCX)
    ' If every count is zero, all tables were removed but section 0 stayed, and it now gets a line
    ' saying no hazards were found.
    If iCrewCount + iEOCount + iTimbercount + iScantrepoCount = 0 Then AddTextToSection(sFinalDOCX, 0, "No Hazards identified")

    ConvertToPdf(sFinalDOCX, Path.ChangeExtension(sFinalDOCX, ".PDF"))
    Return True
  End Function

End Class
