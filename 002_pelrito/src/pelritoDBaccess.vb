Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' Reads and writes the external databases that K-Sources.TXT lists (source types ACCESS, SQL, ORACLE, SQLITE).
''' The source is the SOURCEFILE of K-Sources.TXT: a database file (.sqlite/.db: SQLite with SpatiaLite,
''' .mdb/.accdb: Access through OleDb), a file holding a connection string, or a connection string itself
''' (Provider=...: OleDb; Server=/Database=/Initial Catalog=: SQL Server; otherwise Oracle).
''' Calls use the connection that KeepConnect(True) holds open, else open one for the call.
''' </summary>
Public Class pelritoDBaccess
    Private _sType As String
    Private _sConnection As String
    Private _conn As DbConnection = Nothing
    Private _bFullLogging As Boolean = False

    Public Sub New(sSource As String)
        Dim sExt As String = IO.Path.GetExtension(sSource).ToLower
        If sExt = ".sqlite" Or sExt = ".sqlite3" Or sExt = ".db" Then
            _sType = "SQLITE"
            _sConnection = "Data Source=" & sSource.Replace("\", IO.Path.DirectorySeparatorChar)
            Exit Sub
        End If
        If sExt = ".mdb" Or sExt = ".accdb" Then
            _sType = "ACCESS"
            _sConnection = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & sSource
            Exit Sub
        End If
        _sConnection = sSource
        If IO.File.Exists(sSource) Then _sConnection = IO.File.ReadAllText(sSource).Trim
        Dim sLow As String = _sConnection.ToLower
        If sLow.Contains("provider=") Then
            _sType = "ACCESS"
        ElseIf sLow.Contains("server=") Or sLow.Contains("database=") Or sLow.Contains("initial catalog=") Then
            _sType = "SQL"
        Else
            _sType = "ORACLE"
        End If
    End Sub

    Public Sub SetFullLogging(bFull As Boolean)
        _bFullLogging = bFull
    End Sub

    ''' <summary>True opens the connection and keeps it for the following calls; False closes it.</summary>
    Public Function KeepConnect(bKeep As Boolean) As Boolean
        If Not bKeep Then
            If _conn IsNot Nothing Then _conn.Close()
            _conn = Nothing
            Return True
        End If
        If _conn IsNot Nothing Then Return True
        Try
            _conn = OpenConnection()
            Return True
        Catch ex As Exception
            pelritoUtils.logtofile("DB connect failed: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>Makes sure a row with the FOID exists: runs sInsert (tokens &lt;TABLE&gt;, &lt;FOIDFIELD&gt;, &lt;FOID&gt;) or a plain INSERT when none is there.</summary>
    Public Function CreateNewRow(sTable As String, sFOIDField As String, sFOID As String, sInsert As String) As Boolean
        Try
            Return WithConnection(False, Function(c)
                                             Dim n As Object = NewCommand(c, "SELECT COUNT(*) FROM " & sTable & " WHERE " & sFOIDField & "=" & P(0), sFOID).ExecuteScalar()
                                             If Convert.ToInt32(n) > 0 Then Return True
                                             Dim sSQL As String = "INSERT INTO " & sTable & " (" & sFOIDField & ") VALUES (" & P(0) & ")"
                                             If sInsert <> "" Then sSQL = sInsert.Replace("<TABLE>", sTable).Replace("<FOIDFIELD>", sFOIDField).Replace("<FOID>", P(0))
                                             NewCommand(c, sSQL, sFOID).ExecuteNonQuery()
                                             Return True
                                         End Function)
        Catch ex As Exception
            pelritoUtils.logtofile("DB CreateNewRow " & sTable & " " & sFOID & ": " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets one field of the row whose sKeyField is sKeyValue; True when a row changed. A value that is a geometry
    ''' constructor built by the caller (GeomFromText('wkt',srid), geometry::STGeomFromText(...), SDO_GEOMETRY(...))
    ''' goes into the statement as it is; every other value is a parameter. bOwnConnection: use a connection of
    ''' its own for this call even when one is kept.
    ''' </summary>
    Public Function UpdateSingleField(sTable As String, sKeyField As String, sKeyValue As String, sField As String, sValue As String, bOwnConnection As Boolean) As Boolean
        Try
            Return WithConnection(bOwnConnection, Function(c)
                                                      Dim cmd As DbCommand
                                                      If Regex.IsMatch(sValue, "^(GeomFromText|geometry::STGeomFromText|SDO_GEOMETRY)\('[^']*',\s*\d+\)$") Then
                                                          cmd = NewCommand(c, "UPDATE " & sTable & " SET " & Q(sField) & "=" & sValue & " WHERE " & sKeyField & "=" & P(0), sKeyValue)
                                                      Else
                                                          cmd = NewCommand(c, "UPDATE " & sTable & " SET " & Q(sField) & "=" & P(0) & " WHERE " & sKeyField & "=" & P(1), sValue, sKeyValue)
                                                      End If
                                                      Return cmd.ExecuteNonQuery() > 0
                                                  End Function)
        Catch ex As Exception
            pelritoUtils.logtofile("DB UpdateSingleField " & sTable & "." & sField & " " & sKeyValue & ": " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>Oracle geometry from WKT too long for a literal: the WKT goes as a CLOB parameter. sSource is the source the caller gave New.</summary>
    Public Function UpdateGeomFieldORACLE(sTable As String, sKeyField As String, sKeyValue As String, sGeomField As String, sWKT As String, sSRID As String, sSource As String, bOwnConnection As Boolean) As Boolean
        Try
            Return WithConnection(bOwnConnection, Function(c)
                                                      Dim cmd As DbCommand = NewCommand(c, "UPDATE " & sTable & " SET " & sGeomField & "=SDO_GEOMETRY(" & P(0) & "," & P(1) & ") WHERE " & sKeyField & "=" & P(2), sWKT, CInt(sSRID), sKeyValue)
                                                      CType(cmd.Parameters(0), OracleParameter).OracleType = OracleType.Clob
                                                      Return cmd.ExecuteNonQuery() > 0
                                                  End Function)
        Catch ex As Exception
            pelritoUtils.logtofile("DB UpdateGeomFieldORACLE " & sTable & " " & sKeyValue & ": " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>Runs SQL and gives its rows: one line per row (Environment.NewLine), each "Field:Value" joined by tabs; "" on an error.</summary>
    Public Function Query(sSQL As String) As String
        Try
            Return WithConnection(False, Function(c)
                                             Dim ssRows As New List(Of String)
                                             Using r As DbDataReader = NewCommand(c, sSQL).ExecuteReader()
                                                 While r.Read()
                                                     Dim ssPairs As New List(Of String)
                                                     For i As Integer = 0 To r.FieldCount - 1
                                                         ssPairs.Add(r.GetName(i) & ":" & AsText(r.GetValue(i)))
                                                     Next
                                                     ssRows.Add(String.Join(vbTab, ssPairs))
                                                 End While
                                             End Using
                                             Return String.Join(Environment.NewLine, ssRows)
                                         End Function)
        Catch ex As Exception
            pelritoUtils.logtofile("DB Query failed: " & ex.Message & " " & sSQL)
            Return ""
        End Try
    End Function

    ''' <summary>Runs SQL: the number of rows changed, or of rows given by a SELECT; -1 on an error.</summary>
    Public Function SimpleQuery(sSQL As String) As Integer
        Try
            Return WithConnection(False, Function(c)
                                             Using r As DbDataReader = NewCommand(c, sSQL).ExecuteReader()
                                                 If r.FieldCount = 0 Then Return r.RecordsAffected
                                                 Dim n As Integer = 0
                                                 While r.Read()
                                                     n += 1
                                                 End While
                                                 Return n
                                             End Using
                                         End Function)
        Catch ex As Exception
            pelritoUtils.logtofile("DB SimpleQuery failed: " & ex.Message & " " & sSQL)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Writes the rows of a query as JFL records of sClass; the first column is the FOID, then the geometry:
    ''' sGeom "WKT" one WKT column, "E,N" two columns, "LAT,LNG" latitude then longitude. The other columns become
    ''' fields. Returns the number of records, -1 on an error.
    ''' </summary>
    Public Function RebuildJFLfromDBquery(sJFL As String, sSQL As String, sClass As String, sGeom As String) As Integer
        Try
            Return WithConnection(False, Function(c)
                                             Dim n As Integer = 0
                                             Using r As DbDataReader = NewCommand(c, sSQL).ExecuteReader(), w As New IO.StreamWriter(sJFL, False)
                                                 While r.Read()
                                                     Dim nFirstField As Integer = If(sGeom = "WKT", 2, 3)
                                                     Dim sWKT As String = AsText(r.GetValue(1))
                                                     If sGeom = "E,N" Then sWKT = "POINT(" & AsText(r.GetValue(1)) & " " & AsText(r.GetValue(2)) & ")"
                                                     If sGeom = "LAT,LNG" Then sWKT = "POINT(" & AsText(r.GetValue(2)) & " " & AsText(r.GetValue(1)) & ")"
                                                     Dim ssNames As New List(Of String)
                                                     For i As Integer = 0 To nFirstField - 1
                                                         ssNames.Add(r.GetName(i))
                                                     Next
                                                     Dim sLine As String = "{" & pelritoUtils.mkJSONpair("_CLASS", sClass) & "," & pelritoUtils.mkJSONpair("_FOID", AsText(r.GetValue(0))) & "," & pelritoUtils.mkJSONpair("_GEOM", sWKT)
                                                     If sGeom = "LAT,LNG" Then sLine = sLine & "," & pelritoUtils.mkJSONpair("llgeom", sWKT)
                                                     For i As Integer = nFirstField To r.FieldCount - 1
                                                         If ssNames.Contains(r.GetName(i)) Or TypeOf r.GetValue(i) Is Byte() Then Continue For
                                                         ssNames.Add(r.GetName(i))
                                                         sLine = sLine & "," & pelritoUtils.mkJSONpair(r.GetName(i), AsText(r.GetValue(i)))
                                                     Next
                                                     w.WriteLine(sLine & "},")
                                                     n += 1
                                                 End While
                                             End Using
                                             Return n
                                         End Function)
        Catch ex As Exception
            pelritoUtils.logtofile("DB RebuildJFLfromDBquery failed: " & ex.Message & " " & sSQL)
            Return -1
        End Try
    End Function

    Private Function AsText(v As Object) As String
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A record's field name as a column: quoted when it holds more than letters, digits and _.</summary>
    Private Function Q(sName As String) As String
        If Regex.IsMatch(sName, "^\w+$") Then Return sName
        If _sType = "ACCESS" Or _sType = "SQL" Then Return "[" & sName.Replace("]", "]]") & "]"
        Return """" & sName.Replace("""", """""") & """"
    End Function

    ''' <summary>The placeholder of parameter i in this source's SQL.</summary>
    Private Function P(i As Integer) As String
        If _sType = "ACCESS" Then Return "?"
        If _sType = "ORACLE" Then Return ":p" & i
        Return "@p" & i
    End Function

    Private Function NewCommand(c As DbConnection, sSQL As String, ParamArray values() As Object) As DbCommand
        Dim cmd As DbCommand = c.CreateCommand()
        cmd.CommandText = sSQL
        For i As Integer = 0 To values.Length - 1
            Dim prm As DbParameter = cmd.CreateParameter()
            prm.ParameterName = If(_sType = "ORACLE", "p" & i, "@p" & i)
            prm.Value = values(i)
            cmd.Parameters.Add(prm)
        Next
        If _bFullLogging Then pelritoUtils.logtofile("SQL: " & sSQL & If(values.Length > 0, " [" & String.Join("|", values) & "]", ""))
        Return cmd
    End Function

    Private Function WithConnection(Of T)(bOwnConnection As Boolean, work As Func(Of DbConnection, T)) As T
        If _conn IsNot Nothing And Not bOwnConnection Then Return work(_conn)
        Using c As DbConnection = OpenConnection()
            Return work(c)
        End Using
    End Function

    Private Function OpenConnection() As DbConnection
        Dim c As DbConnection
        Select Case _sType
            Case "SQLITE" : EnableSQLiteExtensions() : c = New SqliteConnection(_sConnection)
            Case "ACCESS" : c = New OleDbConnection(_sConnection)
            Case "SQL" : c = New SqlConnection(_sConnection)
            Case Else : c = New OracleConnection(_sConnection)
        End Select
        c.Open()
        If _sType = "SQLITE" Then
            ' SpatiaLite gives GeomFromText/AsText; a plain SQLite source works without it.
            Try
                NewCommand(c, "SELECT load_extension('mod_spatialite')").ExecuteScalar()
            Catch ex As Exception
                pelritoUtils.logtofile("SpatiaLite not loaded: " & ex.Message)
            End Try
        End If
        Return c
    End Function

    ' Mono.Data.Sqlite has no switch for extension loading: SQLite's auto-extension hook turns it on for every
    ' connection opened after this, so that load_extension('mod_spatialite') may run.
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function SQLiteExtensionInit(db As IntPtr, pzErrMsg As IntPtr, pApi As IntPtr) As Integer
    <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function sqlite3_auto_extension(xEntryPoint As SQLiteExtensionInit) As Integer
    End Function
    <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function sqlite3_enable_load_extension(db As IntPtr, onoff As Integer) As Integer
    End Function
    Private Shared _extensionInit As SQLiteExtensionInit = Nothing

    Private Shared Sub EnableSQLiteExtensions()
        If _extensionInit IsNot Nothing Then Exit Sub
        _extensionInit = Function(db As IntPtr, pzErrMsg As IntPtr, pApi As IntPtr) sqlite3_enable_load_extension(db, 1)
        sqlite3_auto_extension(_extensionInit)
    End Sub
End Class
