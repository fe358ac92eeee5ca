' Stand-in for Microsoft SQL Server, for running and testing the library where no SQL Server can be had.
' It listens on 127.0.0.1 and speaks the part of TDS that Mono's SqlClient uses (PRELOGIN, LOGIN7, SQL
' batch, transaction begin/commit/rollback); it does no SQL of its own but runs each batch on SQLite.
' Usage: mono SqlServer.exe PORT DATABASE_FILE [SCRIPT.sql ...]   (the scripts run once, when the file is created)
Module Program

    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main(ByVal args As String())
        Dim dbFile As String = args(1)
        If Not File.Exists(dbFile) Then
            Using cn As New SqliteConnection("Data Source=" & dbFile)
                cn.Open()
                For i As Integer = 2 To args.Length - 1
                    Execute(cn, File.ReadAllText(args(i)))
                Next
            End Using
        End If

        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Threading.Thread(Sub() Serve(client, dbFile))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    ' One SQLite connection per client connection, so that a transaction belongs to its connection.
    Private Sub Serve(ByVal client As TcpClient, ByVal dbFile As String)
        Try
            Using db As New SqliteConnection("Data Source=" & dbFile)
                db.Open()
                Dim stream As NetworkStream = client.GetStream()
                Dim msgType As Byte
                Dim payload As Byte() = ReadMessage(stream, msgType)
                Do While payload IsNot Nothing
                    Dim answer As New MemoryStream
                    Dim w As New BinaryWriter(answer, Encoding.Unicode)
                    Dim headers As Integer = BitConverter.ToInt32(payload, 0) ' ALL_HEADERS length, for a batch or a transaction request
                    Select Case msgType
                        Case &H12 : WritePreLogin(w)
                        ' Any user name and password are accepted and the database is always
                        ' reported as master, whatever Initial Catalog asks for, unlike SQL
                        ' Server, which checks the login and switches to the requested database.
                        Case &H10
                            EnvChange(w, 1, BVarChar("master"), BVarChar("master"))
                            EnvChange(w, 7, New Byte() {5}.Concat(Collation).ToArray(), {0})
                            EnvChange(w, 4, BVarChar("4096"), BVarChar("4096"))
                            w.Write(CByte(&HAD)) : w.Write(CShort(1 + 4 + 1 + 2 * 6 + 4))
                            w.Write(CByte(1)) : w.Write(New Byte() {&H74, 0, 0, 4}) : w.Write(BVarChar("SQLite")) : w.Write(1)
                            Done(w, 0, 0)
                        Case &H1
                            RunBatch(w, db, Encoding.Unicode.GetString(payload, headers, payload.Length - headers))
                        Case &HE
                            Dim request As Short = BitConverter.ToInt16(payload, headers)
                            Dim descriptor As Byte() = {8, 1, 0, 0, 0, 0, 0, 0, 0}
                            ' Only begin, commit and rollback do anything here; any other
                            ' transaction request gets a bare DONE and changes nothing, unlike SQL
                            ' Server.
                            Select Case request
                                Case 5 : Execute(db, "BEGIN") : EnvChange(w, 8, descriptor, {0})
                                Case 7 : Execute(db, "COMMIT") : EnvChange(w, 9, {0}, descriptor)
                                Case 8 : Execute(db, "ROLLBACK") : EnvChange(w, 10, {0}, descriptor)
                            End Select
                            Done(w, 0, 0)
                    End Select
                    WriteMessage(stream, answer.ToArray())
                    payload = ReadMessage(stream, msgType)
                Loop
            End Using
        Catch ex As IOException
            ' The client went away.
        Finally
            client.Close()
        End Try
    End Sub

    ' Runs one batch and writes its result sets, or its row count, or the error.
    Private Sub RunBatch(ByVal w As BinaryWriter, ByVal db As SqliteConnection, ByVal sql As String)
        ' SQLite has no SELECT TOP n: it writes it SELECT ... LIMIT n.
        sql = RegularExpressions.Regex.Replace(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*?)[\s;]*$", "SELECT $2 LIMIT $1",
                                                RegularExpressions.RegexOptions.IgnoreCase Or RegularExpressions.RegexOptions.Singleline)
        Dim results As New List(Of Tuple(Of Byte(), Long))
        Dim affected As Integer
        Try
            Using cm As New SqliteCommand(sql, db), dr As SqliteDataReader = cm.ExecuteReader()
                Do
                    If dr.FieldCount > 0 Then results.Add(ReadResult(dr))
                Loop While dr.NextResult()
                affected = Math.Max(dr.RecordsAffected, 0)
            End Using
        Catch ex As Exception
            ' Every failure goes back as error number 50000, state 1, class 16 with SQLite's own
            ' message, unlike SQL Server, where each error has its own number and text.
            Dim msg As String = ex.Message
            w.Write(CByte(&HAA)) : w.Write(CShort(4 + 1 + 1 + 2 + 2 * msg.Length + 1 + 2 * 6 + 1 + 4))
            w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
            w.Write(CShort(msg.Length)) : w.Write(Encoding.Unicode.GetBytes(msg))
            w.Write(BVarChar("SQLite")) : w.Write(CByte(0)) : w.Write(1)
            Done(w, 2, 0)
            Return
        End Try
        If results.Count = 0 Then Done(w, &H10, affected)
        For i As Integer = 0 To results.Count - 1
            w.Write(results(i).Item1)
            Done(w, If(i < results.Count - 1, &H11, &H10), results(i).Item2)
        Next
    End Sub

    ' COLMETADATA and one ROW a row: integers as bigint, other numbers as float, the rest as nvarchar.
    Private Function ReadResult(ByVal dr As SqliteDataReader) As Tuple(Of Byte(), Long)
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms, Encoding.Unicode)
        Dim kinds(dr.FieldCount - 1) As Byte
        w.Write(CByte(&H81)) : w.Write(CShort(dr.FieldCount))
        For i As Integer = 0 To dr.FieldCount - 1
            Select Case Type.GetTypeCode(dr.GetFieldType(i))
                ' An int column therefore reaches the client as bigint and reads back as Long, and
                ' a decimal as float, unlike SQL Server, which keeps each column's declared type.
                Case TypeCode.Boolean, TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64 : kinds(i) = &H26
                Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : kinds(i) = &H6D
                Case Else : kinds(i) = &HE7
            End Select
            w.Write(0) : w.Write(CShort(1)) : w.Write(kinds(i))
            If kinds(i) = &HE7 Then w.Write(CShort(8000)) : w.Write(Collation) Else w.Write(CByte(8))
            w.Write(BVarChar(dr.GetName(i)))
        Next
        Dim rows As Long = 0
        Do While dr.Read()
            rows += 1
            w.Write(CByte(&HD1))
            For i As Integer = 0 To dr.FieldCount - 1
                Dim v As Object = dr.GetValue(i)
                If IsDBNull(v) Then
                    If kinds(i) = &HE7 Then w.Write(CShort(-1)) Else w.Write(CByte(0))
                ElseIf kinds(i) = &H26 Then
                    w.Write(CByte(8)) : w.Write(Convert.ToInt64(v))
                ElseIf kinds(i) = &H6D Then
                    w.Write(CByte(8)) : w.Write(Convert.ToDouble(v))
                Else
                    Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(v))
                    w.Write(CShort(text.Length)) : w.Write(text)
                End If
            Next
        Loop
        Return Tuple.Create(ms.ToArray(), rows)
    End Function

    Private Sub WritePreLogin(ByVal w As BinaryWriter)
        ' Option rows (token, offset and length big-endian), 0xFF, then VERSION, ENCRYPTION (not
        ' supported), INSTOPT, THREADID (empty) and MARS (off).
        Dim data As Byte()() = {New Byte() {9, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim offset As Integer = data.Length * 5 + 1
        For i As Integer = 0 To data.Length - 1
            w.Write(New Byte() {CByte(i), CByte(offset >> 8), CByte(offset And 255), 0, CByte(data(i).Length)})
            offset += data(i).Length
        Next
        w.Write(CByte(&HFF))
        For Each d As Byte() In data
            w.Write(d)
        Next
    End Sub

    Private Sub Execute(ByVal db As SqliteConnection, ByVal sql As String)
        Using cm As New SqliteCommand(sql, db)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub EnvChange(ByVal w As BinaryWriter, ByVal kind As Byte, ByVal newValue As Byte(), ByVal oldValue As Byte())
        w.Write(CByte(&HE3)) : w.Write(CShort(1 + newValue.Length + oldValue.Length))
        w.Write(kind) : w.Write(newValue) : w.Write(oldValue)
    End Sub

    Private Sub Done(ByVal w As BinaryWriter, ByVal status As Short, ByVal rows As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(CShort(0)) : w.Write(rows)
    End Sub

    Private Function BVarChar(ByVal s As String) As Byte()
        Return New Byte() {CByte(s.Length)}.Concat(Encoding.Unicode.GetBytes(s)).ToArray()
    End Function

    ' Reads packets until the one marked last, and joins their payloads; Nothing once the client has gone.
    Private Function ReadMessage(ByVal stream As Stream, ByRef msgType As Byte) As Byte()
        Dim payload As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header) Then Return Nothing
            msgType = header(0)
            Dim body((header(2) * 256 + header(3)) - 8 - 1) As Byte
            If Not ReadFully(stream, body) Then Return Nothing
            payload.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return payload.ToArray()
    End Function

    Private Function ReadFully(ByVal stream As Stream, ByVal buffer As Byte()) As Boolean
        Dim got As Integer = 0
        Do While got < buffer.Length
            Dim n As Integer = stream.Read(buffer, got, buffer.Length - got)
            If n <= 0 Then Return False
            got += n
        Loop
        Return True
    End Function

    ' Sends a tabular result in packets of at most 4096 bytes, the last one marked so.
    Private Sub WriteMessage(ByVal stream As Stream, ByVal payload As Byte())
        Dim offset As Integer = 0
        Do
            Dim size As Integer = Math.Min(4096 - 8, payload.Length - offset)
            Dim last As Boolean = offset + size = payload.Length
            stream.Write(New Byte() {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, 1, 0}, 0, 8)
            stream.Write(payload, offset, size)
            offset += size
            If last Then Exit Do
        Loop
    End Sub

End Module
