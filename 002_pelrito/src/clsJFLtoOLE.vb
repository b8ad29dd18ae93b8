Imports System.IO
Imports NetTopologySuite.Geometries

''' <summary>
''' Turns new jobs found in an external (OLE/SQL) database into job packages for the mobiles.
''' The definition file holds KEY=value lines: SOURCEFILE (the database, as pelritoDBaccess opens it),
''' QUERY (SQL whose columns are the id, the geometry, then the fields), CLASS, GEOMETRY (WKT, E,N or
''' LAT,LNG, as pelritoDBaccess reads them; WKT when empty), USERFIELD and JOBFIELD (the fields that name
''' each row's field user and job) and, when map tiles are wanted, WMSURL.
''' Each job becomes [root]\wmscache\[user]\[job]\[job].JFL (a header, then its records); with WMSURL the
''' request [root]\wmscache\[user]\[job].wmsreq (lines WMSURL=, BOUNDS=minX,minY,maxX,maxY of the job's
''' features, FOLDER=the package folder) is written for the tile cache (frmGenCache). A job whose package
''' [root]\outbox\[user]\[job].ZMP was already made is left out.
''' </summary>
Public Class clsJFLtoOLE

    Public Event eProgress(sMsg As String)

    Public Sub GenerateBatchJFLS(sRootFolder As String, sDefFile As String)
        Dim S = Function(sKey As String) pelritoUtils.GetSetting(sKey, sDefFile)
        Dim sGeom As String = If(S("GEOMETRY") = "", "WKT", S("GEOMETRY"))
        Dim sQueryJFL As String = pelritoUtils.GetTempFolder() & "\OLEQuery.JFL"
        Dim n As Integer = New pelritoDBaccess(S("SOURCEFILE")).RebuildJFLfromDBquery(sQueryJFL, S("QUERY"), S("CLASS"), sGeom)
        RaiseEvent eProgress(n & " records from " & Path.GetFileName(sDefFile))
        If n <= 0 Then Return
        Dim lRecs As List(Of String) = JFLtoASCII.ReadRecords(sQueryJFL)
        pelritoUtils.DeleteFile(sQueryJFL)
        For Each oJob In lRecs.GroupBy(Function(r) pelritoUtils.ExtractJSONfield(S("USERFIELD"), r) & "\" & pelritoUtils.ExtractJSONfield(S("JOBFIELD"), r))
            If File.Exists(sRootFolder & "\outbox\" & oJob.Key & ".ZMP") Then Continue For
            Dim sPackage As String = sRootFolder & "\wmscache\" & oJob.Key
            Directory.CreateDirectory(sPackage)
            Dim sJFL As String = sPackage & "\" & pelritoUtils.getCSVField(1, oJob.Key, "\") & ".JFL"
            File.WriteAllLines(sJFL, {JFLtoASCII.MkHeader(sJFL, pelritoUtils.getCSVField(0, oJob.Key, "\"), "")}.Concat(oJob))
            If S("WMSURL") <> "" Then
                Dim oExtent As New Envelope
                For Each sRec In oJob
                    oExtent.ExpandToInclude(JFLtoASCII.ReadGeom(pelritoUtils.ExtractJSONfield("_GEOM", sRec)).EnvelopeInternal)
                Next
                File.WriteAllLines(sPackage & ".wmsreq", {"WMSURL=" & S("WMSURL"), "BOUNDS=" & String.Join(",", {oExtent.MinX, oExtent.MinY, oExtent.MaxX, oExtent.MaxY}.Select(AddressOf JFLtoASCII.Num)), "FOLDER=" & sPackage})
            End If
            RaiseEvent eProgress("New job " & oJob.Key & ": " & oJob.Count & " records")
        Next
    End Sub

End Class
