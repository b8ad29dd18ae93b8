' clsJFLtoPostGIS: moves JFL records to and from the hosted asset store, a PostGIS database with the schema
' kglobal (Resources/kglobal_schema.sql), over Npgsql.
' The *.postgisconnection file holds one line "host;port;database;user;password;ssl" (ssl 1 = SSL required),
' the form frmExtras writes when it updates the connection strings.
' A record is stored as its columns foid (_FOID), featclass (_CLASS), geom (_GEOM, kept in lat/long), company,
' fielduser, project, jobname, kcapdate, and json (its other fields). A query row comes back as a record: column 1
' is _FOID, column 2 _GEOM, featclass _CLASS (else the class given), json columns give their fields, any other
' column a field of its own name.
Imports System.Globalization
Imports System.IO
Imports System.Web.Script.Serialization
Imports Npgsql

Public Class clsJFLtoPostGIS

    Private _iSRID As Integer = 4326
    Private _bGrayExport As Boolean = False
    Private ReadOnly _oJSON As New JavaScriptSerializer()
    ' Record fields that have their own column (llgeom is read back from geom).
    Private Shared ReadOnly _sColumnFields As String() = {"_FOID", "_CLASS", "_GEOM", "company", "fielduser", "project", "jobname", "kcapdate", "llgeom"}

    ' The SRID of the _GEOM of the records sent by clsJFLtoGlobalPOSTGIS (default 4326, lat/long).
    Public Sub SetSRID(sSRID As String)
        _iSRID = pelritoUtils.ToInt(sSRID)
    End Sub

    ' Records read back are drawn in gray on the mobile.
    Public Sub SetToGrayExport(bGray As Boolean)
        _bGrayExport = bGray
    End Sub

    ' Writes the rows of the query (<TABLE> stands for sTable) to sJFL, one record a line. Returns the count, -1 on error.
    Public Function RebuildJFLfromPostGISDBquery(sConnectionFile As String, sTable As String, sClass As String, sSQL As String, sJFL As String) As Integer
        Try
            Dim lstRecords As List(Of String) = ReadRows(sConnectionFile, sTable, sSQL, Function(r) RowToRecord(r, sClass))
            Directory.CreateDirectory(Path.GetDirectoryName(sJFL))
            File.WriteAllLines(sJFL, lstRecords)
            Return lstRecords.Count
        Catch ex As Exception
            pelritoUtils.logtofile("RebuildJFLfromPostGISDBquery failed: " & ex.Message)
            Return -1
        End Try
    End Function

    ' The first value of the query's first row as a number (0 when there is none); -1 on error.
    Public Function SimpleQuery(sConnectionFile As String, sTable As String, sSQL As String) As Integer
        Try
            Using oConn As NpgsqlConnection = OpenConnection(sConnectionFile),
                  oCmd As New NpgsqlCommand(sSQL.Replace("<TABLE>", sTable), oConn)
                Dim oResult As Object = oCmd.ExecuteScalar()
                If oResult Is Nothing OrElse IsDBNull(oResult) Then Return 0
                Return Convert.ToInt32(oResult)
            End Using
        Catch ex As Exception
            pelritoUtils.logtofile("SimpleQuery failed: " & ex.Message)
            Return -1
        End Try
    End Function

    ' The rows of the query: rows by line break, columns by tab, each cell "name<sSeparator>value". "" on error.
    Public Function Query(sConnectionFile As String, sTable As String, sSQL As String, sSeparator As String) As String
        Try
            Return String.Join(Environment.NewLine, ReadRows(sConnectionFile, sTable, sSQL,
                Function(r) String.Join(vbTab, Enumerable.Range(0, r.FieldCount).Select(Function(i) r.GetName(i) & sSeparator & CellText(r, i)))))
        Catch ex As Exception
            pelritoUtils.logtofile("Query failed: " & ex.Message)
            Return ""
        End Try
    End Function

    ' Stores every record of the JFL for the company: points in sTable, lines in sTable_line, areas in sTable_area.
    ' A record replaces the company's row of the same FOID. Returns the count stored, -1 on error (nothing stored).
    Public Function clsJFLtoGlobalPOSTGIS(sCompany As String, sUser As String, sJFL As String, sConnectionFile As String, sTable As String) As Integer
        Try
            Dim sHeader As String = pelritoUtils.GetJobHeaderLine(sJFL)
            Dim iCount As Integer = 0
            Using oConn As NpgsqlConnection = OpenConnection(sConnectionFile),
                  oTrans As NpgsqlTransaction = oConn.BeginTransaction()
                For Each sLine As String In File.ReadAllLines(sJFL)
                    Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
                    If sClass = "" Then Continue For
                    Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
                    Dim sTarget As String = sTable
                    If sGeom.ToUpper.Contains("LINESTRING") Then sTarget = sTable & "_line"
                    If sGeom.ToUpper.Contains("POLYGON") Then sTarget = sTable & "_area"
                    Dim dicFields As New Dictionary(Of String, Object)
                    For Each sField As String In pelritoUtils.ExtractJSONFieldNames(sLine)
                        If Not _sColumnFields.Contains(sField, StringComparer.OrdinalIgnoreCase) Then dicFields(sField) = pelritoUtils.ExtractJSONfield(sField, sLine)
                    Next
                    Dim sKcapDate As String = pelritoUtils.ExtractJSONfield("kcapdate", sLine)
                    If sKcapDate = "" Then sKcapDate = Date.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'")

                    Using oCmd As New NpgsqlCommand("DELETE FROM " & sTarget & " WHERE company=@company AND foid=@foid;" &
                                                    "INSERT INTO " & sTarget & " (foid,company,featclass,fielduser,project,jobname,kcapdate,geom,json) " &
                                                    "VALUES (@foid,@company,@featclass,@fielduser,@project,@jobname,@kcapdate," &
                                                    "ST_Transform(ST_GeomFromText(@geom,@srid),4326),CAST(@json AS json))", oConn, oTrans)
                        oCmd.Parameters.AddWithValue("foid", pelritoUtils.ExtractJSONfield("_FOID", sLine))
                        oCmd.Parameters.AddWithValue("company", sCompany)
                        oCmd.Parameters.AddWithValue("featclass", sClass)
                        oCmd.Parameters.AddWithValue("fielduser", sUser)
                        oCmd.Parameters.AddWithValue("project", FirstValue(pelritoUtils.ExtractJSONfield("project", sLine), pelritoUtils.ExtractJSONfield("Project", sHeader)))
                        oCmd.Parameters.AddWithValue("jobname", FirstValue(pelritoUtils.ExtractJSONfield("jobname", sLine), pelritoUtils.ExtractJSONfield("Name", sHeader)))
                        oCmd.Parameters.AddWithValue("kcapdate", sKcapDate)
                        oCmd.Parameters.AddWithValue("geom", NpgsqlTypes.NpgsqlDbType.Text, If(sGeom = "", CObj(DBNull.Value), sGeom))
                        oCmd.Parameters.AddWithValue("srid", _iSRID)
                        oCmd.Parameters.AddWithValue("json", _oJSON.Serialize(dicFields))
                        oCmd.ExecuteNonQuery()
                    End Using
                    iCount += 1
                Next
                oTrans.Commit()
            End Using
            Return iCount
        Catch ex As Exception
            pelritoUtils.logtofile("clsJFLtoGlobalPOSTGIS failed: " & ex.Message)
            Return -1
        End Try
    End Function

    Private Function OpenConnection(sConnectionFile As String) As NpgsqlConnection
        Dim sParts() As String = File.ReadAllLines(sConnectionFile)(0).Trim().Split(";"c)
        Dim oBuilder As New NpgsqlConnectionStringBuilder()
        oBuilder.Host = sParts(0)
        oBuilder.Port = CInt(sParts(1))
        oBuilder.Database = sParts(2)
        oBuilder.Username = sParts(3)
        oBuilder.Password = sParts(4)
        oBuilder.SslMode = If(sParts.Length > 5 AndAlso sParts(5) = "1", SslMode.Require, SslMode.Disable)
        Dim oConn As New NpgsqlConnection(oBuilder.ConnectionString)
        oConn.Open()
        Return oConn
    End Function

    ' The rows of the query (<TABLE> stands for sTable), each made text by rowText.
    Private Function ReadRows(sConnectionFile As String, sTable As String, sSQL As String, rowText As Func(Of NpgsqlDataReader, String)) As List(Of String)
        Dim lstRows As New List(Of String)
        Using oConn As NpgsqlConnection = OpenConnection(sConnectionFile),
              oCmd As New NpgsqlCommand(sSQL.Replace("<TABLE>", sTable), oConn),
              oReader As NpgsqlDataReader = oCmd.ExecuteReader()
            While oReader.Read()
                lstRows.Add(rowText(oReader))
            End While
        End Using
        Return lstRows
    End Function

    Private Function RowToRecord(oReader As NpgsqlDataReader, sClass As String) As String
        Dim lstPairs As New List(Of String)
        For i As Integer = 0 To oReader.FieldCount - 1
            Dim sValue As String = CellText(oReader, i)
            Dim sName As String = oReader.GetName(i)
            If sValue = "" Then Continue For
            If i = 0 Then
                lstPairs.Add(pelritoUtils.mkJSONpair("_FOID", sValue))
            ElseIf i = 1 Then
                lstPairs.Add(pelritoUtils.mkJSONpair("_GEOM", sValue))
            ElseIf sName = "featclass" Then
                sClass = sValue
            ElseIf oReader.GetDataTypeName(i).StartsWith("json") Then
                Dim dicFields As Dictionary(Of String, Object) = _oJSON.DeserializeObject(sValue)
                For Each kv As KeyValuePair(Of String, Object) In dicFields
                    If _bGrayExport AndAlso kv.Key = "_STYLE" Then Continue For
                    lstPairs.Add(pelritoUtils.mkJSONpair(kv.Key, If(TypeOf kv.Value Is String, kv.Value, _oJSON.Serialize(kv.Value))))
                Next
            Else
                lstPairs.Add(pelritoUtils.mkJSONpair(sName, sValue))
            End If
        Next
        lstPairs.Insert(1, pelritoUtils.mkJSONpair("_CLASS", sClass))
        If _bGrayExport Then lstPairs.Add(pelritoUtils.mkJSONpair("_STYLE", "Gray,1"))
        Return "{" & String.Join(",", lstPairs) & "},"
    End Function

    ' A cell as text: "" for NULL and for a raw geometry (a query gives its text through ST_AsText).
    Private Function CellText(oReader As NpgsqlDataReader, i As Integer) As String
        If oReader.IsDBNull(i) OrElse oReader.GetDataTypeName(i).EndsWith("geometry") Then Return ""
        Return Convert.ToString(oReader.GetValue(i), CultureInfo.InvariantCulture)
    End Function

    Private Function FirstValue(sValue As String, sElse As String) As String
        If sValue <> "" Then Return sValue
        Return sElse
    End Function

End Class
