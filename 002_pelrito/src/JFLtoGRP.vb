Imports System.IO
Imports NetTopologySuite.Geometries

''' <summary>
''' Builds the background-map package the mobiles draw under their data: a graphics file (.GRP) and
''' its layer file (.LAY, beside it with the same name).
''' GRP: first line "GRP,[features],[minX],[minY],[maxX],[maxY]", then one line per feature,
''' "[colour],[width],[WKT]".
''' LAY: a 128-byte header, "***,128," and the column names padded to 126 characters plus CRLF (callers
''' may overwrite it in place with their own names), then one comma-separated row per feature in GRP
''' order: _CLASS, _FOID and the fields of the first record that fit in the header.
''' </summary>
Public Class JFLtoGRP

    ''' <summary>The style of a feature is its class's setting in sStyleConfig ("[class]=[colour],[width]"),
    ''' else its _STYLE, else Black,1.</summary>
    Public Sub ConvertJFLtoGRP(sJFL As String, sGRP As String, sStyleConfig As String)
        Dim lRecs As List(Of String) = JFLtoASCII.ReadRecords(sJFL).Where(Function(s) pelritoUtils.ExtractJSONfield("_GEOM", s) <> "").ToList
        Dim sHeader As String = "***,128,_CLASS,_FOID"
        Dim lCols As New List(Of String) From {"_CLASS", "_FOID"}
        For Each sField In If(lRecs.Count > 0, pelritoUtils.ExtractJSONFieldNames(lRecs(0)), New List(Of String)).Where(Function(s) Not s.StartsWith("_"))
            If (sHeader & "," & sField).Length > 126 Then Exit For
            sHeader &= "," & sField
            lCols.Add(sField)
        Next
        Dim lGRP As New List(Of String)
        Dim lLAY As New List(Of String) From {sHeader.PadRight(126)}
        Dim oExtent As New Envelope
        For Each sRec In lRecs
            Dim sWKT As String = pelritoUtils.ExtractJSONfield("_GEOM", sRec)
            oExtent.ExpandToInclude(JFLtoASCII.ReadGeom(sWKT).EnvelopeInternal)
            Dim sStyle As String = pelritoUtils.GetSetting(pelritoUtils.ExtractJSONfield("_CLASS", sRec), sStyleConfig)
            If sStyle = "" Then sStyle = pelritoUtils.ExtractJSONfield("_STYLE", sRec)
            lGRP.Add(If(sStyle = "", "Black,1", sStyle) & "," & sWKT)
            lLAY.Add(String.Join(",", lCols.Select(Function(c) JFLtoASCII.Quote(pelritoUtils.ExtractJSONfield(c, sRec)))))
        Next
        lGRP.Insert(0, "GRP," & lRecs.Count & "," & String.Join(",", {oExtent.MinX, oExtent.MinY, oExtent.MaxX, oExtent.MaxY}.Select(Function(d) JFLtoASCII.Num(If(oExtent.IsNull, 0, d)))))
        Directory.CreateDirectory(Path.GetDirectoryName(sGRP))
        File.WriteAllLines(sGRP, lGRP)
        File.WriteAllText(Path.ChangeExtension(sGRP, ".LAY"), String.Join(vbCrLf, lLAY) & vbCrLf)
    End Sub

End Class
