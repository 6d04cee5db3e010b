' Stand-in for Microsoft SQL Server, for running and testing the program here: it speaks just the part of
' TDS that Mono's SqlClient uses for the program's statements, and runs them in SQLite. Each login's
' Initial Catalog is the file FOLDER/<catalog>.db, made from schema.sql when it is missing.
' Start: dotnet run --project stubs/SqlServer -- FOLDER (listens on 127.0.0.1:1433 until stopped).
Module SqlServer
    Private ordner As String

    Sub Main(args As String())
        ordner = args(0)
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client.GetStream()))
        Loop
    End Sub

    Sub Serve(s As Stream)
        Dim db As SqliteConnection = Nothing
        Dim typ As Byte
        Try
            Do
                Dim m = ReadMessage(s, typ)
                Dim w As New BinaryWriter(New MemoryStream)
                Select Case typ
                    Case &H12 ' PRELOGIN: VERSION, ENCRYPTION = not supported
                        w.Write(Bytes(0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2))
                    Case &H10 ' LOGIN7: the database name's offset and length stand at bytes 68 and 70
                        ' Only the database name is taken from the login. This stub accepts any
                        ' user and password, unlike SQL Server, which rejects a failed login.
                        db = Open(Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), BitConverter.ToUInt16(m, 70) * 2))
                        w.Write(Bytes(&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0))
                        w.Write(Bytes(&HAD, 16, 0, 1, &H74, 0, 0, 4))
                        BVarchar(w, "TDS")
                        w.Write(&H10000000)
                        Done(w, 0, 0)
                    Case &H3
                        Rpc(db, m, w)
                End Select
                Send(s, CType(w.BaseStream, MemoryStream).ToArray())
            Loop
        Catch ex As EndOfStreamException
        End Try
    End Sub

    Function Open(catalog As String) As SqliteConnection
        Dim dateiname = Path.Combine(ordner, catalog & ".db")
        Dim neu = Not File.Exists(dateiname)
        Dim db As New SqliteConnection("Data Source=" & dateiname)
        db.Open()
        If neu Then
            Dim cmd = db.CreateCommand()
            cmd.CommandText = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql"))
            cmd.ExecuteNonQuery()
        End If
        Return db
    End Function

    ' sp_executesql: the statement, its declaration, then the named parameters.
    Sub Rpc(db As SqliteConnection, m As Byte(), w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(m))
        r.BaseStream.Position = BitConverter.ToInt32(m, 0) + 6
        Dim namen As New List(Of String)
        Dim werte As New List(Of Object)
        Do While r.BaseStream.Position < m.Length
            namen.Add(Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)))
            r.ReadByte()
            werte.Add(ReadValue(r))
        Loop
        Dim sql As String = werte(0)
        ' The command builder's schema query: columns only, and only for this request.
        Dim fmtonly = sql.Contains("SET FMTONLY ON;")
        If fmtonly Then sql = sql.Substring(sql.IndexOf("SET FMTONLY ON;") + 15)
        Dim top = Regex.Match(sql, "(?i)\btop\s+(\d+)")
        ' Only TOP is translated, into an SQLite LIMIT at the statement's end. Other T-SQL that
        ' SQLite does not know fails here, even where SQL Server would run it.
        If top.Success Then sql = sql.Remove(top.Index, top.Length) & " limit " & top.Groups(1).Value
        Dim cmd = db.CreateCommand()
        cmd.CommandText = sql
        For i = 2 To namen.Count - 1
            If Regex.IsMatch(sql, namen(i) & "\b") Then cmd.Parameters.AddWithValue(namen(i), werte(i))
        Next
        Try
            If Not sql.TrimStart().StartsWith("select", StringComparison.OrdinalIgnoreCase) Then
                Done(w, &H10, cmd.ExecuteNonQuery())
                Return
            End If
            Using rd = cmd.ExecuteReader()
                Columns(w, rd, Regex.Match(sql, "(?i)\bfrom\s+(\w+)").Groups(1).Value)
                Dim anzahl = 0
                Do While Not fmtonly AndAlso rd.Read()
                    w.Write(CByte(&HD1))
                    For i = 0 To rd.FieldCount - 1
                        WriteValue(w, Kind(rd, i), rd.GetValue(i))
                    Next
                    anzahl += 1
                Loop
                Done(w, &H10, anzahl)
            End Using
        Catch ex As Exception
            w.BaseStream.SetLength(0)
            w.Write(CByte(&HAA))
            w.Write(CShort(14 + 2 * ex.Message.Length))
            ' Every failure goes out with the same fixed error number, whatever SQLite reported.
            ' SQL Server instead sends the number of the error that occurred.
            w.Write(50000)
            w.Write(Bytes(1, 16))
            w.Write(CShort(ex.Message.Length))
            w.Write(Encoding.Unicode.GetBytes(ex.Message))
            w.Write(Bytes(0, 0, 0, 0, 0, 0))
            Done(w, 2, 0)
        End Try
    End Sub

    ' COLMETADATA, then TABNAME and COLINFO, which the command builder needs: every column nullable and
    ' writable, the first one the key and, where it is a number, the identity.
    Sub Columns(w As BinaryWriter, rd As SqliteDataReader, tabelle As String)
        w.Write(CByte(&H81))
        w.Write(CShort(rd.FieldCount))
        For i = 0 To rd.FieldCount - 1
            w.Write(0)
            w.Write(CShort(If(i = 0 And Kind(rd, 0) = "int", &H19, 9)))
            Select Case Kind(rd, i)
                Case "int" : w.Write(Bytes(&H26, 4))
                Case "bit" : w.Write(Bytes(&H68, 1))
                Case "datetime" : w.Write(Bytes(&H6F, 8))
                Case "float" : w.Write(Bytes(&H6D, 8))
                Case Else : w.Write(Bytes(&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34))
            End Select
            BVarchar(w, rd.GetName(i))
        Next
        w.Write(CByte(&HA4))
        w.Write(CShort(3 + 2 * tabelle.Length))
        w.Write(CByte(1))
        w.Write(CShort(tabelle.Length))
        w.Write(Encoding.Unicode.GetBytes(tabelle))
        w.Write(CByte(&HA5))
        w.Write(CShort(3 * rd.FieldCount))
        For i = 1 To rd.FieldCount
            w.Write(Bytes(i, 1, If(i = 1, 8, 0)))
        Next
    End Sub

    Function Kind(rd As SqliteDataReader, i As Integer) As String
        Dim t = rd.GetDataTypeName(i).ToLowerInvariant()
        If t.StartsWith("int") Then Return "int"
        If t = "bit" Or t = "datetime" Or t = "float" Then Return t
        Return "nvarchar"
    End Function

    ' Datetimes are kept as text, so that the program's own comparisons such as <='2020-01-01 11:00:00' hold.
    Function ReadValue(r As BinaryReader) As Object
        Dim typ = r.ReadByte()
        If typ = &H63 Then ' ntext
            r.ReadBytes(9)
            Return Encoding.Unicode.GetString(r.ReadBytes(r.ReadInt32()))
        End If
        If typ <> &HE7 Then ' int, bit, datetime
            r.ReadByte()
            Select Case r.ReadByte()
                Case 0 : Return DBNull.Value
                Case 1 : Return r.ReadByte()
                Case 4 : Return r.ReadInt32()
            End Select
            Return New DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddSeconds(r.ReadUInt32() / 300).ToString("yyyy-MM-dd HH:mm:ss")
        End If
        Dim max = r.ReadUInt16()
        r.ReadBytes(5)
        If max <> &HFFFF Then
            Dim n = r.ReadUInt16()
            Return If(n = &HFFFF, DBNull.Value, Encoding.Unicode.GetString(r.ReadBytes(n)))
        End If
        If r.ReadInt64() = -1 Then Return DBNull.Value
        Dim teile As New MemoryStream
        Do ' nvarchar(max) comes in chunks, the last one empty
            Dim n = r.ReadInt32()
            If n = 0 Then Return Encoding.Unicode.GetString(teile.ToArray())
            teile.Write(r.ReadBytes(n))
        Loop
    End Function

    Sub WriteValue(w As BinaryWriter, typ As String, v As Object)
        If v Is DBNull.Value Then
            If typ = "nvarchar" Then w.Write(CUShort(&HFFFF)) Else w.Write(CByte(0))
            Return
        End If
        Select Case typ
            Case "int"
                w.Write(CByte(4))
                w.Write(CInt(v))
            Case "bit"
                w.Write(Bytes(1, v))
            Case "float"
                w.Write(CByte(8))
                w.Write(CDbl(v))
            Case "datetime"
                Dim d = DateTime.Parse(CStr(v), Globalization.CultureInfo.InvariantCulture)
                w.Write(CByte(8))
                w.Write((d.Date - New DateTime(1900, 1, 1)).Days)
                w.Write(CUInt(d.TimeOfDay.TotalSeconds * 300))
            Case Else
                Dim text = Encoding.Unicode.GetBytes(CStr(v))
                w.Write(CUShort(text.Length))
                w.Write(text)
        End Select
    End Sub

    Sub BVarchar(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub Done(w As BinaryWriter, status As Integer, anzahl As Long)
        w.Write(CByte(&HFD))
        w.Write(CShort(status))
        w.Write(CShort(0))
        w.Write(anzahl)
    End Sub

    Function Bytes(ParamArray b As Byte()) As Byte()
        Return b
    End Function

    Function ReadMessage(s As Stream, ByRef typ As Byte) As Byte()
        Dim m As New MemoryStream
        Do
            Dim kopf(7) As Byte
            s.ReadExactly(kopf)
            typ = kopf(0)
            Dim body(kopf(2) * 256 + kopf(3) - 9) As Byte
            s.ReadExactly(body)
            m.Write(body)
            If (kopf(1) And 1) = 1 Then Return m.ToArray()
        Loop
    End Function

    ' Replies go out in packets of at most 4096 bytes, the last one marked.
    Sub Send(s As Stream, data As Byte())
        Dim pos = 0
        Do
            Dim n = Math.Min(4088, data.Length - pos)
            Dim letztes = pos + n = data.Length
            s.Write(Bytes(4, If(letztes, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0))
            s.Write(data, pos, n)
            pos += n
            If letztes Then Return
        Loop
    End Sub
End Module
