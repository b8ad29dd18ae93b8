Imports System.IO
''' <summary>
''' Finds the postcode nearest to a point (easting, northing) in the postcode files of a folder and its sub folders:
''' CSV lines "postcode",quality,easting,northing,... as in the Code-Point Open downloads. The files are read at the
''' first look-up; "" when the folder holds no postcode.
''' </summary>
Public Class clsPostCodeFinder
  Private ReadOnly _sFolder As String
  Private _lCodes As List(Of String) = Nothing
  Private ReadOnly _lPoints As New List(Of pelritoMaths.dPT3d)

  Public Sub New(ByVal sFolder As String)
    _sFolder = sFolder
  End Sub

  Private Sub ReadPostCodeFiles()
    _lCodes = New List(Of String)
    For Each sFile As String In Directory.GetFiles(_sFolder, "*", SearchOption.AllDirectories)
      If Path.GetExtension(sFile).ToLower <> ".csv" Then Continue For
      For Each sLine As String In File.ReadLines(sFile)
        Dim dE As Double = getCSVFieldN(2, sLine, ",")
        Dim dN As Double = getCSVFieldN(3, sLine, ",")
        If dE = 0 And dN = 0 Then Continue For 'a header line, a short line or a postcode with no position
        _lCodes.Add(getCSVField(0, sLine, ",").Trim(""""c).Trim)
        _lPoints.Add(New pelritoMaths.dPT3d(dE, dN, 0))
      Next
    Next
  End Sub

  Public Function FindPostCode(ByVal dX As Double, ByVal dY As Double) As String
    If _lCodes Is Nothing Then ReadPostCodeFiles()
    Dim sBest As String = ""
    Dim dBest As Double = Double.MaxValue
    For i As Integer = 0 To _lCodes.Count - 1
      Dim d As Double = GetDist(dX, dY, _lPoints(i).X, _lPoints(i).Y)
      If d < dBest Then
        dBest = d
        sBest = _lCodes(i)
      End If
    Next
    Return sBest
  End Function
End Class
