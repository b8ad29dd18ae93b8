Imports System.IO
''' <summary>
''' Draws the height profile of a job: the POINT records of a JFL in file order, their height (Z) against the
''' distance along them, as a line graph in a JPG with the height range and the length written on it.
''' </summary>
Public Class clsProfileGraph
  ''' <returns>False when the JFL holds fewer than two points (no profile to draw).</returns>
  Public Function GenProfile(ByVal sJFL As String, ByVal sJPG As String, ByVal iWidth As Integer, ByVal iHeight As Integer) As Boolean
    Dim lPts As New List(Of pelritoMaths.dPT3d)
    For Each sLine As String In ReadAllLines(sJFL)
      Dim sGEOM As String = ExtractJSONfield("_GEOM", sLine)
      If sGEOM.StartsWith("POINT") Then lPts.Add(WKTtoPT(sGEOM))
    Next
    If lPts.Count < 2 Then Return False
    Dim lChainage As New List(Of Double) From {0}
    For i As Integer = 1 To lPts.Count - 1
      lChainage.Add(lChainage(i - 1) + GetDist(lPts(i - 1).X, lPts(i - 1).Y, lPts(i).X, lPts(i).Y))
    Next
    Dim dLength As Double = Math.Max(lChainage.Last, 0.001)
    Dim dMinZ As Double = lPts.Min(Function(p) p.Z)
    Dim dMaxZ As Double = lPts.Max(Function(p) p.Z)
    Dim dRange As Double = Math.Max(dMaxZ - dMinZ, 0.001)
    Const iMargin As Integer = 60
    Dim lGraph As New List(Of PointF)
    For i As Integer = 0 To lPts.Count - 1
      lGraph.Add(New PointF(CSng(iMargin + lChainage(i) / dLength * (iWidth - 2 * iMargin)), CSng(iHeight - iMargin - (lPts(i).Z - dMinZ) / dRange * (iHeight - 2 * iMargin))))
    Next
    Directory.CreateDirectory(Path.GetDirectoryName(sJPG))
    Using bmp As New Bitmap(iWidth, iHeight), g As Graphics = Graphics.FromImage(bmp), pen As New Pen(Color.Blue, 3), fnt As New Font(FontFamily.GenericSansSerif, 12)
      g.Clear(Color.White)
      g.DrawRectangle(Pens.Gray, iMargin, iMargin, iWidth - 2 * iMargin, iHeight - 2 * iMargin)
      g.DrawLines(pen, lGraph.ToArray)
      g.DrawString(dMaxZ.ToString("0.000"), fnt, Brushes.Black, 2, iMargin)
      g.DrawString(dMinZ.ToString("0.000"), fnt, Brushes.Black, 2, iHeight - iMargin - 20)
      g.DrawString("0", fnt, Brushes.Black, iMargin, iHeight - iMargin + 4)
      g.DrawString(dLength.ToString("0.0"), fnt, Brushes.Black, iWidth - iMargin - 40, iHeight - iMargin + 4)
      Using fs As FileStream = File.Create(sJPG)
        bmp.Save(fs, Imaging.ImageFormat.Jpeg)
      End Using
    End Using
    Return True
  End Function
End Class
