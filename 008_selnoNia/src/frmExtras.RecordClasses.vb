' Holds two nested helpers that write observation records as JSON object text and read key fields
' back out of such text. TotalStnObs turns a name and time into an RO record or a Station record.
' Each of its two builders joins comma-separated pairs and wraps them in braces. clsQuickJFL pulls
' the _FOID, _CLASS and _GEOM fields out of one raw line.
Partial Public Class frmExtras
    Inherits System.Windows.Forms.Form

    Partial Private Class TotalStnObs
        Public dtObsTime As DateTime
        Public sName As String

        Public Function ToROJSON() As String
            ' The location from CoorindateObservation becomes the _GEOM value as WKT.
            Dim dObsLoc = CoorindateObservation()
            Dim sThing = mkJSONpair("_FOID", "K4D-RO-" & sName) & ","
            sThing = sThing & mkJSONpair("_EDITTED", StandardDate(dtObsTime, True)) & ","
            sThing = sThing & mkJSONpair("_CLASS", "RO") & ","
            sThing = sThing & mkJSONpair("_GEOM", dObsLoc.asWKT) & ","

            sThing = sThing & mkJSONpair("ROName", sName) & ","

            ' Trim(",") drops the comma after the last pair, and a comma is then appended after
            ' the closing brace.
            Return "{" & sThing.Trim(",") & "},"
        End Function

        Public Function ToStationJSON() As String
            ' Every station gets these same fixed coordinates, whatever sName or dtObsTime hold.
            Dim dRef3d = New pelritoMaths.dPT3d(523379.505, 273415.503, 50)
            Dim sThing = mkJSONpair("_FOID", "K-4D-STN-" & sName) & ","
            sThing = sThing & mkJSONpair("_EDITTED", StandardDate(dtObsTime, True)) & ","
            sThing = sThing & mkJSONpair("_CLASS", "Station") & ","
            sThing = sThing & mkJSONpair("_STYLE", "Red,6") & ","

            sThing = sThing & mkJSONpair("_GEOM", dRef3d.asWKT) & ","

            sThing = sThing & mkJSONpair("StnName", sName) & ","
            Return "{" & sThing.Trim(",") & "},"
        End Function
    End Class
    Private Class clsQuickJFL
        Public sFOID, sCLASS, sLine As String
        Public dPT As pelritoMaths.dPT3d
        ''' <summary>
        ''' The raw line is kept unchanged in sLine, and the _GEOM text is passed to the dPT3d
        ''' constructor.
        ''' </summary>
        Public Sub New(sRawLine As String)
            sFOID = ExtractJSONfield("_FOID", sRawLine)
            dPT = New pelritoMaths.dPT3d(ExtractJSONfield("_GEOM", sRawLine))
            sCLASS = ExtractJSONfield("_CLASS", sRawLine)
            sLine = sRawLine
        End Sub
    End Class

End Class
