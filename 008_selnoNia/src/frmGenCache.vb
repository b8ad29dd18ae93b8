Imports System.Globalization
Imports System.IO

' frmGenCache: builds a WMS cache package, the map images of a rectangle fetched from a WMS service into a package
' folder, as tiles of 500 x 500 map units (British National Grid, EPSG:27700) on a 500 grid, each a 1000 x 1000 JPEG
' "<x>_<y>.jpg" (its lower-left corner) with its world file (.jgw).
' A request file (*.wmsreq, written by clsJFLtoOLE) holds KEY=value lines: WMSURL (the WMS service),
' BOUNDS=minX,minY,maxX,maxY and FOLDER (the package folder). A rectangle given directly (Manual WMS Cache) uses the
' service at the setting WMSSERVER (default http://203.0.113.10:8080) and fills the folder shown on the form.
Public Class frmGenCache

    Private Const TILESIZE As Double = 500
    Private Const TILEPIXELS As Integer = 1000
    Private _oArea As pelritoMaths.dRECT3d
    Private _sWMSURL As String

    Public Sub myInit(sRequestFile As String)
        Dim sBox() As String = pelritoUtils.GetSetting("BOUNDS", sRequestFile).Split(","c)
        myInit(New pelritoMaths.dRECT3d(New pelritoMaths.dPT3d(ToDouble(sBox(0)), ToDouble(sBox(1)), 0), New pelritoMaths.dPT3d(ToDouble(sBox(2)), ToDouble(sBox(3)), 0)))
        _sWMSURL = pelritoUtils.GetSetting("WMSURL", sRequestFile)
        txtFolder.Text = pelritoUtils.GetSetting("FOLDER", sRequestFile)
    End Sub

    Public Sub myInit(oArea As pelritoMaths.dRECT3d)
        _oArea = oArea
        Dim sServer As String = GetConfigSetting("WMSSERVER")
        If sServer = "" Then sServer = "http://203.0.113.10:8080"
        _sWMSURL = sServer & "/geoserver/ows/wms"
        lblArea.Text = "Area " & oArea.pLL.X & "," & oArea.pLL.Y & " - " & oArea.pUR.X & "," & oArea.pUR.Y
        txtFolder.Text = GetMyDaldarixFolder() & "\Cache\WMS"
        lblProgress.Text = ""
    End Sub

    Public Sub PerformFullDownload()
        Dim sFolder As String = txtFolder.Text
        Directory.CreateDirectory(sFolder)
        Dim iTiles As Integer = 0
        Dim iDone As Integer = 0
        Using oWeb As New Net.WebClient()
            Dim dX As Double = Math.Floor(_oArea.pLL.X / TILESIZE) * TILESIZE
            Do
                Dim dY As Double = Math.Floor(_oArea.pLL.Y / TILESIZE) * TILESIZE
                Do
                    Dim sTile As String = sFolder & "\" & dX.ToString(CultureInfo.InvariantCulture) & "_" & dY.ToString(CultureInfo.InvariantCulture) & ".jpg"
                    Dim sBox As String = String.Join(",", {dX, dY, dX + TILESIZE, dY + TILESIZE}.Select(Function(d) d.ToString(CultureInfo.InvariantCulture)))
                    iTiles += 1
                    lblProgress.Text = "Map image " & iTiles
                    Application.DoEvents()
                    Try
                        oWeb.DownloadFile(_sWMSURL & If(_sWMSURL.Contains("?"), "&", "?") & "version=1.1.0&request=GetMap&layers=mmtopo_bd&styles=&srs=EPSG:27700&bbox=" & sBox &
                                          "&width=" & TILEPIXELS & "&height=" & TILEPIXELS & "&format=image%2Fjpeg", sTile)
                        If oWeb.ResponseHeaders("Content-Type").StartsWith("image") Then
                            Dim dPixel As Double = TILESIZE / TILEPIXELS
                            File.WriteAllLines(Path.ChangeExtension(sTile, ".jgw"), {dPixel, 0, 0, -dPixel, dX + dPixel / 2, dY + TILESIZE - dPixel / 2}.Select(Function(d) d.ToString(CultureInfo.InvariantCulture)))
                            iDone += 1
                        Else
                            DeleteFile(sTile)
                        End If
                    Catch ex As Exception
                        logtofile("WMS cache: " & sBox & " " & ex.Message)
                    End Try
                    dY += TILESIZE
                Loop While dY < _oArea.pUR.Y
                dX += TILESIZE
            Loop While dX < _oArea.pUR.X
        End Using
        lblProgress.Text = iDone & "/" & iTiles & " map images in " & sFolder
    End Sub

    Private Sub btnDownload_Click(sender As Object, e As EventArgs) Handles btnDownload.Click
        PerformFullDownload()
    End Sub

End Class
