' Stand-in for SQL Server: a TDS 7.4 server on 127.0.0.1 that keeps each database (the login's
' database name) in its own SQLite file, created from the schema file <schema>/<database>.sql.
' The SQL the service sends is handed to SQLite as it is, but for OUTPUT Inserted.…, which becomes
' RETURNING …. It answers SQL batches and sp_executesql RPC calls; it has no encryption.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>
''' Serve reads one client message at a time and dispatches on its packet type. It buffers the reply
''' tokens in memory and sends them back as packets. The SQLite connection and the column-type map
''' that Login sets up are the only state a session keeps, and every later batch or RPC uses them. A
''' batch sent before a successful login fails inside Execute and comes back as an error token. Rpc
''' decodes parameters with ReadValue and, like a batch, ends in Execute, which formats rows through
''' WriteRows.
''' </summary>
Public Class TdsServer
    Private Const PACKET_SIZE As Integer = 4096
    ' Latin1_General_CI_AS
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Epoch As New DateTime(1900, 1, 1)
    Private ReadOnly m_strDataDir As String
    Private ReadOnly m_strSchemaDir As String

    Public Sub New(strDataDir As String, strSchemaDir As String)
        m_strDataDir = strDataDir
        m_strSchemaDir = strSchemaDir
        Directory.CreateDirectory(strDataDir)
    End Sub

    Public Sub Serve(client As TcpClient)
        Dim db As SqliteConnection = Nothing
        Dim columnTypes As Dictionary(Of String, String) = Nothing
        Using client
            Dim stream = client.GetStream()
            Try
                Do
                    Dim bytType As Byte
                    Dim msg = ReadMessage(stream, bytType)
                    If msg Is Nothing Then Exit Do
                    Dim w As New BinaryWriter(New MemoryStream())
                    Select Case bytType
                        Case &H12 : WritePrelogin(w)
                        Case &H10 : db = Login(msg, w, columnTypes)
                        Case &H1 : Execute(db, columnTypes, Unicode(msg, CInt(BitConverter.ToUInt32(msg, 0)), msg.Length), New List(Of KeyValuePair(Of String, Object)), w, False)
                        Case &H3 : Rpc(db, columnTypes, msg, w)
                        Case &H6 : WriteDone(w, &HFD, &H20, 0, 0)
                    End Select
                    ' A message of any other type, such as a transaction manager request, matches
                    ' no case and gets a reply packet with no tokens, where SQL Server would
                    ' answer it.
                    Send(stream, DirectCast(w.BaseStream, MemoryStream).ToArray())
                Loop
            Catch ex As IOException
            Finally
                If db IsNot Nothing Then db.Dispose()
            End Try
        End Using
    End Sub

    ' Reads one message, which may span several packets; Nothing at the end of the stream
    Private Shared Function ReadMessage(stream As Stream, ByRef bytType As Byte) As Byte()
        Dim msg As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFull(stream, header) Then Return Nothing
            bytType = header(0)
            Dim body(((CInt(header(2)) << 8) Or header(3)) - 9) As Byte
            If Not ReadFull(stream, body) Then Return Nothing
            msg.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return msg.ToArray()
        Loop
    End Function

    Private Shared Function ReadFull(stream As Stream, buffer As Byte()) As Boolean
        Dim intRead As Integer = 0
        While intRead < buffer.Length
            Dim n = stream.Read(buffer, intRead, buffer.Length - intRead)
            If n = 0 Then Return False
            intRead += n
        End While
        Return True
    End Function

    ' Sends a tabular result, split into packets
    Private Shared Sub Send(stream As Stream, payload As Byte())
        Dim intOffset As Integer = 0
        Dim bytId As Byte = 1
        Do
            Dim n = Math.Min(PACKET_SIZE - 8, payload.Length - intOffset)
            Dim blnLast = intOffset + n = payload.Length
            Dim packet(n + 7) As Byte
            packet(0) = 4
            packet(1) = If(blnLast, CByte(1), CByte(0))
            packet(2) = CByte((n + 8) >> 8)
            packet(3) = CByte((n + 8) And &HFF)
            packet(6) = bytId
            Array.Copy(payload, intOffset, packet, 8, n)
            stream.Write(packet, 0, packet.Length)
            intOffset += n
            bytId = CByte((bytId + 1) And &HFF)
            If blnLast Then Exit Do
        Loop
    End Sub

    Private Shared Function Unicode(msg As Byte(), intStart As Integer, intEnd As Integer) As String
        Return Encoding.Unicode.GetString(msg, intStart, intEnd - intStart)
    End Function

    Private Shared Sub WritePrelogin(w As BinaryWriter)
        ' options VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS; then their data
        Dim options As Byte()() = {New Byte() {13, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim intOffset = options.Length * 5 + 1
        For i = 0 To options.Length - 1
            w.Write(CByte(i))
            w.Write(New Byte() {CByte(intOffset >> 8), CByte(intOffset And &HFF), 0, CByte(options(i).Length)})
            intOffset += options(i).Length
        Next
        w.Write(CByte(&HFF))
        For Each o In options
            w.Write(o)
        Next
    End Sub

    ' LOGIN7: opens the SQLite file of the database it names
    Private Function Login(msg As Byte(), w As BinaryWriter, ByRef columnTypes As Dictionary(Of String, String)) As SqliteConnection
        ' Only the database name is read from LOGIN7. The user name and password are never looked
        ' at, so any login succeeds when the schema file exists, unlike SQL Server.
        Dim strDatabase = Unicode(msg, BitConverter.ToUInt16(msg, 68), BitConverter.ToUInt16(msg, 68) + 2 * BitConverter.ToUInt16(msg, 70))
        Dim strSchema = Path.Combine(m_strSchemaDir, strDatabase & ".sql")
        If Not File.Exists(strSchema) Then
            WriteError(w, 4060, "Cannot open database """ & strDatabase & """ requested by the login. The login failed.")
            WriteDone(w, &HFD, 2, 0, 0)
            Return Nothing
        End If
        Dim db As New SqliteConnection("Data Source=" & Path.Combine(m_strDataDir, strDatabase & ".db"))
        db.Open()
        Using cmd = db.CreateCommand()
            cmd.CommandText = "SELECT count(*) FROM sqlite_master"
            If CLng(cmd.ExecuteScalar()) = 0 Then
                ' uniqueidentifier compares whatever the letter case, as on SQL Server
                cmd.CommandText = Regex.Replace(File.ReadAllText(strSchema), "\buniqueidentifier\b", "uniqueidentifier COLLATE NOCASE", RegexOptions.IgnoreCase)
                cmd.ExecuteNonQuery()
            End If
        End Using
        columnTypes = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Using cmd = db.CreateCommand()
            cmd.CommandText = "SELECT p.name, lower(p.type) FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table'"
            Using r = cmd.ExecuteReader()
                While r.Read()
                    columnTypes(r.GetString(0)) = r.GetString(1)
                End While
            End Using
        End Using

        WriteEnvChange(w, 1, BVarChar(strDatabase), BVarChar("master"))
        WriteEnvChange(w, 7, {CByte(5)}.Concat(Collation).ToArray(), {CByte(0)})
        WriteEnvChange(w, 4, BVarChar(PACKET_SIZE.ToString()), BVarChar(PACKET_SIZE.ToString()))
        Dim ack As New MemoryStream()
        ack.Write({CByte(1), CByte(&H74), CByte(0), CByte(0), CByte(4)}, 0, 5)
        Dim name = BVarChar("TDS stand-in")
        ack.Write(name, 0, name.Length)
        ack.Write({CByte(13), CByte(0), CByte(0), CByte(0)}, 0, 4)
        WriteToken(w, &HAD, ack.ToArray())
        WriteDone(w, &HFD, 0, 0, 0)
        Return db
    End Function

    ' RPC: sp_executesql with its statement, parameter list and parameters
    Private Sub Rpc(db As SqliteConnection, columnTypes As Dictionary(Of String, String), msg As Byte(), w As BinaryWriter)
        Dim pos = CInt(BitConverter.ToUInt32(msg, 0))
        Dim intNameLength = BitConverter.ToUInt16(msg, pos)
        Dim blnExecuteSql As Boolean
        If intNameLength = &HFFFF Then
            blnExecuteSql = BitConverter.ToUInt16(msg, pos + 2) = 10
            pos += 4
        Else
            blnExecuteSql = Unicode(msg, pos + 2, pos + 2 + 2 * intNameLength).ToLowerInvariant().EndsWith("sp_executesql")
            pos += 2 + 2 * intNameLength
        End If
        pos += 2
        Dim params As New List(Of KeyValuePair(Of String, Object))
        While pos < msg.Length
            Dim strName = Unicode(msg, pos + 1, pos + 1 + 2 * msg(pos))
            pos += 1 + 2 * msg(pos) + 1
            params.Add(New KeyValuePair(Of String, Object)(strName, ReadValue(msg, pos)))
        End While
        If Not blnExecuteSql OrElse params.Count < 1 Then
            ' Any procedure other than sp_executesql, named or given by id, is refused here, where
            ' SQL Server would run it.
            WriteError(w, 2812, "Only sp_executesql is supported.")
            WriteDone(w, &HFE, 2, 0, 0)
            Return
        End If
        ' params(1), the parameter declaration list, is skipped, so parameter types come from the
        ' values ReadValue decodes rather than from the declared types, unlike SQL Server.
        Execute(db, columnTypes, CStr(params(0).Value), params.Skip(2).ToList(), w, True)
    End Sub

    ' Reads one RPC parameter value of the types SqlClient sends for Guid, String, Integer, Long, Date
    Private Shared Function ReadValue(msg As Byte(), ByRef pos As Integer) As Object
        Dim bytType = msg(pos)
        pos += 1
        Select Case bytType
            Case &H26, &H24, &H68, &H6D, &H6F ' INTN, GUID, BITN, FLTN, DATETIMN
                Dim n = msg(pos + 1)
                pos += 2 + n
                If n = 0 Then Return DBNull.Value
                Dim at = pos - n
                Select Case bytType
                    Case &H26 : Return If(n = 8, BitConverter.ToInt64(msg, at), If(n = 4, BitConverter.ToInt32(msg, at), If(n = 2, BitConverter.ToInt16(msg, at), CLng(msg(at)))))
                    Case &H24 : Return New Guid(msg.Skip(at).Take(16).ToArray())
                    Case &H68 : Return msg(at) <> 0
                    Case &H6D : Return If(n = 8, BitConverter.ToDouble(msg, at), BitConverter.ToSingle(msg, at))
                    Case Else : Return Epoch.AddDays(BitConverter.ToInt32(msg, at)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(msg, at + 4) / 0.3))
                End Select
            Case &HE7, &HEF, &HA7, &HAF, &HA5 ' NVARCHAR, NCHAR, VARCHAR, CHAR, VARBINARY
                Dim intMax = BitConverter.ToUInt16(msg, pos)
                pos += If(bytType = &HA5, 2, 7)
                Dim data As New MemoryStream()
                If intMax = &HFFFF Then
                    Dim blnNull = BitConverter.ToUInt64(msg, pos) = UInt64.MaxValue
                    pos += 8
                    If blnNull Then Return DBNull.Value
                    Do
                        Dim n = CInt(BitConverter.ToUInt32(msg, pos))
                        data.Write(msg, pos + 4, n)
                        pos += 4 + n
                        If n = 0 Then Exit Do
                    Loop
                Else
                    Dim n = BitConverter.ToUInt16(msg, pos)
                    pos += 2
                    If n = &HFFFF Then Return DBNull.Value
                    data.Write(msg, pos, n)
                    pos += n
                End If
                If bytType = &HA5 Then Return data.ToArray()
                Return If(bytType = &HE7 OrElse bytType = &HEF, Encoding.Unicode, Encoding.Latin1).GetString(data.ToArray())
            Case Else
                ' Other parameter types, such as decimal, money or date, throw here, outside
                ' Execute's Try. Serve catches only IOException, so the connection drops, whereas
                ' SQL Server accepts these types.
                Throw New NotSupportedException("TDS type 0x" & bytType.ToString("X2"))
        End Select
    End Function

    ' Runs one statement on SQLite and writes its result, its count and any error as tokens
    Private Shared Sub Execute(db As SqliteConnection, columnTypes As Dictionary(Of String, String), strSql As String, params As List(Of KeyValuePair(Of String, Object)), w As BinaryWriter, blnRpc As Boolean)
        Dim intStatus As Integer = &H10
        Dim intCmd As Integer
        Dim lngCount As Long
        Dim result As New BinaryWriter(New MemoryStream())
        Try
            Dim m = Regex.Match(strSql, "\bOUTPUT\s+(.+?)\s+VALUES\s*(\(.*\))", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            If m.Success Then
                strSql = strSql.Remove(m.Index, m.Length).Insert(m.Index, "VALUES" & m.Groups(2).Value & " RETURNING " & Regex.Replace(m.Groups(1).Value, "\bInserted\.", "", RegexOptions.IgnoreCase))
            End If
            ' As on SQL Server, a character column compared with a number takes the number's type:
            ' a value there that is no number fails the statement
            For Each c As Match In Regex.Matches(strSql, "\bFROM\s+\[?(\w+)\]?\s+WHERE\s+\[?(\w+)\]?\s*=\s*(@\w+)", RegexOptions.IgnoreCase)
                Dim strType As String = Nothing
                If params.Any(Function(p) String.Equals(p.Key, c.Groups(3).Value, StringComparison.OrdinalIgnoreCase) AndAlso (TypeOf p.Value Is Long OrElse TypeOf p.Value Is Integer)) AndAlso
                        columnTypes.TryGetValue(c.Groups(2).Value, strType) AndAlso strType.Contains("char") Then
                    Using check = db.CreateCommand()
                        check.CommandText = "SELECT [" & c.Groups(2).Value & "] FROM [" & c.Groups(1).Value & "]"
                        Using r = check.ExecuteReader()
                            While r.Read()
                                If Not r.IsDBNull(0) AndAlso Not Long.TryParse(r.GetString(0), Nothing) Then Throw New InvalidCastException("Conversion failed when converting the nvarchar value '" & r.GetString(0) & "' to data type bigint.")
                            End While
                        End Using
                    End Using
                End If
            Next
            Select Case Regex.Match(strSql, "^\s*(\w+)").Groups(1).Value.ToUpperInvariant()
                Case "INSERT" : intCmd = &HC3
                Case "UPDATE" : intCmd = &HC5
                Case "DELETE" : intCmd = &HC4
                Case Else : intCmd = &HC1
            End Select
            Using cmd = db.CreateCommand()
                cmd.CommandText = strSql
                For Each p In params
                    Dim value = p.Value
                    If TypeOf value Is Guid Then value = value.ToString().ToUpperInvariant()
                    If TypeOf value Is DateTime Then value = CDate(value).ToString("yyyy-MM-dd HH:mm:ss.fff")
                    cmd.Parameters.AddWithValue(p.Key, value)
                Next
                Using r = cmd.ExecuteReader()
                    If r.FieldCount > 0 Then
                        Dim rows As New List(Of Object())
                        While r.Read()
                            Dim row(r.FieldCount - 1) As Object
                            r.GetValues(row)
                            rows.Add(row)
                        End While
                        WriteRows(result, columnTypes, Enumerable.Range(0, r.FieldCount).Select(Function(i) r.GetName(i)).ToArray(), rows)
                        lngCount = rows.Count
                    End If
                    If intCmd <> &HC1 Then lngCount = r.RecordsAffected
                End Using
            End Using
            w.Write(DirectCast(result.BaseStream, MemoryStream).ToArray())
        Catch ex As Exception
            WriteError(w, 50000, ex.Message)
            intStatus = 2
            lngCount = 0
        End Try
        If blnRpc Then
            WriteDone(w, &HFF, intStatus, intCmd, lngCount)
            w.Write(CByte(&H79))
            w.Write(0)
            WriteDone(w, &HFE, intStatus And 2, 0, 0)
        Else
            WriteDone(w, &HFD, intStatus, intCmd, lngCount)
        End If
    End Sub

    ' COLMETADATA and ROW tokens; a column's type comes from the schema, else from its values
    Private Shared Sub WriteRows(w As BinaryWriter, columnTypes As Dictionary(Of String, String), names As String(), rows As List(Of Object()))
        Dim kinds(names.Length - 1) As String
        w.Write(CByte(&H81))
        w.Write(CUShort(names.Length))
        For i = 0 To names.Length - 1
            Dim strDeclared As String = Nothing
            If Not columnTypes.TryGetValue(names(i), strDeclared) Then strDeclared = ""
            Dim intColumn = i
            Dim values = rows.Select(Function(r) r(intColumn)).ToList()
            Dim sample = values.FirstOrDefault(Function(v) Not TypeOf v Is DBNull)
            If strDeclared.StartsWith("uniqueidentifier") Then
                kinds(i) = "guid"
            ElseIf strDeclared = "int" Then
                kinds(i) = "int"
            ElseIf strDeclared.StartsWith("datetime") Then
                kinds(i) = "datetime"
            ElseIf strDeclared = "" AndAlso TypeOf sample Is Long Then
                kinds(i) = "bigint"
            ElseIf strDeclared = "" AndAlso TypeOf sample Is Double Then
                kinds(i) = "float"
            ElseIf values.Any(Function(v) TypeOf v Is String AndAlso CStr(v).Length > 4000) Then
                kinds(i) = "nvarcharmax"
            Else
                kinds(i) = "nvarchar"
            End If
            w.Write(0UI)
            ' Every column is flagged nullable whatever its NOT NULL constraint, unlike SQL
            ' Server, which reports the column's real nullability.
            w.Write(CUShort(1))
            Select Case kinds(i)
                Case "guid" : w.Write({CByte(&H24), CByte(16)})
                Case "int" : w.Write({CByte(&H26), CByte(4)})
                Case "bigint" : w.Write({CByte(&H26), CByte(8)})
                Case "float" : w.Write({CByte(&H6D), CByte(8)})
                Case "datetime" : w.Write({CByte(&H6F), CByte(8)})
                Case Else
                    w.Write(CByte(&HE7))
                    w.Write(If(kinds(i) = "nvarchar", CUShort(8000), UShort.MaxValue))
                    w.Write(Collation)
            End Select
            w.Write(BVarChar(names(i)))
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To names.Length - 1
                Dim value = row(i)
                Dim blnNull = TypeOf value Is DBNull
                Select Case kinds(i)
                    Case "guid"
                        w.Write(CByte(If(blnNull, 0, 16)))
                        If Not blnNull Then w.Write(Guid.Parse(CStr(value)).ToByteArray())
                    Case "int", "bigint", "float"
                        w.Write(CByte(If(blnNull, 0, If(kinds(i) = "int", 4, 8))))
                        If blnNull Then
                        ElseIf kinds(i) = "int" Then
                            w.Write(CInt(value))
                        ElseIf kinds(i) = "bigint" Then
                            w.Write(CLng(value))
                        Else
                            w.Write(CDbl(value))
                        End If
                    Case "datetime"
                        w.Write(CByte(If(blnNull, 0, 8)))
                        If Not blnNull Then
                            Dim d = DateTime.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture)
                            w.Write(CInt((d.Date - Epoch).TotalDays))
                            w.Write(CUInt(Math.Round((d - d.Date).TotalMilliseconds * 0.3)))
                        End If
                    Case "nvarchar"
                        If blnNull Then
                            w.Write(UShort.MaxValue)
                        Else
                            Dim data = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                            w.Write(CUShort(data.Length))
                            w.Write(data)
                        End If
                    Case Else
                        If blnNull Then
                            w.Write(UInt64.MaxValue)
                        Else
                            Dim data = Encoding.Unicode.GetBytes(CStr(value))
                            w.Write(CULng(data.Length))
                            w.Write(CUInt(data.Length))
                            w.Write(data)
                            w.Write(0UI)
                        End If
                End Select
            Next
        Next
    End Sub

    Private Shared Function BVarChar(s As String) As Byte()
        Return {CByte(s.Length)}.Concat(Encoding.Unicode.GetBytes(s)).ToArray()
    End Function

    Private Shared Sub WriteToken(w As BinaryWriter, bytToken As Byte, body As Byte())
        w.Write(bytToken)
        w.Write(CUShort(body.Length))
        w.Write(body)
    End Sub

    Private Shared Sub WriteEnvChange(w As BinaryWriter, bytType As Byte, newValue As Byte(), oldValue As Byte())
        WriteToken(w, &HE3, {bytType}.Concat(newValue).Concat(oldValue).ToArray())
    End Sub

    Private Shared Sub WriteDone(w As BinaryWriter, bytToken As Byte, intStatus As Integer, intCmd As Integer, lngCount As Long)
        w.Write(bytToken)
        w.Write(CUShort(intStatus))
        w.Write(CUShort(intCmd))
        w.Write(lngCount)
    End Sub

    Private Shared Sub WriteError(w As BinaryWriter, intNumber As Integer, strMessage As String)
        Dim body As New BinaryWriter(New MemoryStream())
        body.Write(intNumber)
        body.Write(CByte(1))
        body.Write(CByte(16))
        body.Write(CUShort(strMessage.Length))
        body.Write(Encoding.Unicode.GetBytes(strMessage))
        body.Write(BVarChar("TDS stand-in"))
        body.Write(CByte(0))
        body.Write(1)
        WriteToken(w, &HAA, DirectCast(body.BaseStream, MemoryStream).ToArray())
    End Sub
End Class
