' Stands in for Microsoft SQL Server, for lightbox's DbSql through Mono's managed SqlClient.
' A TDS server on 127.0.0.1 speaking the part of MS-TDS that client uses: PRELOGIN (encryption
' not supported), LOGIN7, SQL batches and ATTENTION. Each database is a SQLite file
' <folder>/<database>.db, and each batch runs on it through Mono.Data.Sqlite.
' Usage: mono tds.exe <port> <folder>
Module Tds
    Dim folder As String

    Sub Main(args As String())
        folder = args(1)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & args(0) & ", databases in " & folder)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    ' One client connection: a message in, the reply out, until the client closes it.
    Sub Serve(client As TcpClient)
        Dim s As NetworkStream = client.GetStream()
        Dim con As SqliteConnection = Nothing
        Dim size As Integer = 4096, type As Integer
        Try
            Do
                Dim msg As Byte() = ReadMessage(s, type)
                If msg Is Nothing Then Exit Do
                Dim w As New BinaryWriter(New MemoryStream)
                Select Case type
                    Case 18 ' PRELOGIN: VERSION 15.0.2000, ENCRYPTION 2 (not supported)
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                    Case 16 ' LOGIN7
                        size = BitConverter.ToInt32(msg, 8)
                        Dim user As String = Field(msg, 40), db As String = Field(msg, 68)
                        Dim file As String = Path.Combine(folder, db & ".db")
                        If Not IO.File.Exists(file) Then
                            ErrorToken(w, 4060, 11, "Cannot open database """ & db & """ requested by the login. The login failed.")
                            ErrorToken(w, 18456, 14, "Login failed for user '" & user & "'.")
                            Done(w, 2, -1)
                        Else
                            con = New SqliteConnection("Data Source=" & file)
                            con.Open()
                            EnvChange(w, 1, db, "master")
                            Token(w, &HAD, Sub()
                                               w.Write(New Byte() {1, &H74, 0, 0, 4}) ' SQL_TSQL, TDS 7.4
                                               BVarchar(w, "lightbox tds stand-in")
                                               w.Write(New Byte() {15, 0, 7, &HD0})
                                           End Sub)
                            EnvChange(w, 4, size.ToString(), "4096")
                            Done(w, 0, -1)
                        End If
                    Case 1 ' SQL batch: ALL_HEADERS, then the text
                        Dim skip As Integer = BitConverter.ToInt32(msg, 0)
                        Batch(w, con, Encoding.Unicode.GetString(msg, skip, msg.Length - skip))
                    Case 6 ' ATTENTION: acknowledge
                        Done(w, &H20, -1)
                End Select
                Send(s, CType(w.BaseStream, MemoryStream).ToArray(), size)
                If type = 16 AndAlso con Is Nothing Then Exit Do
            Loop
        Catch ex As IOException
        Finally
            If con IsNot Nothing Then con.Dispose()
            client.Close()
        End Try
    End Sub

    ' Runs a batch: each result set as COLMETADATA, ROWs and DONE; then a DONE with the changed-row
    ' count for INSERT, UPDATE, DELETE (none for other statements, as SQL Server); errors as ERROR.
    Sub Batch(w As BinaryWriter, con As SqliteConnection, sql As String)
        Console.WriteLine(sql)
        Try
            Using cmd As New SqliteCommand(sql, con), r As SqliteDataReader = cmd.ExecuteReader()
                Do
                    If r.FieldCount > 0 Then Rows(w, r)
                Loop While r.NextResult()
                Dim dml As Boolean = Regex.IsMatch(sql, "^\s*(insert|update|delete|replace)\b", RegexOptions.IgnoreCase)
                Done(w, 0, If(dml, r.RecordsAffected, -1))
            End Using
        Catch ex As Exception
            ErrorToken(w, 50000, 16, ex.Message)
            Done(w, 2, -1)
        End Try
    End Sub

    ' One result set. Column types: 0 INTN, 1 FLTN, 2 DATETIMN (declared DATE or DATETIME), 3 NVARCHAR.
    Sub Rows(w As BinaryWriter, r As SqliteDataReader)
        Dim n As Integer = r.FieldCount, rows As New List(Of Object()), kinds(n - 1) As Integer
        While r.Read()
            Dim v(n - 1) As Object
            r.GetValues(v)
            rows.Add(v)
        End While
        For i As Integer = 0 To n - 1
            If Regex.IsMatch(r.GetDataTypeName(i), "^date(time)?$", RegexOptions.IgnoreCase) Then kinds(i) = 2 : Continue For
            For Each v As Object() In rows
                If IsDBNull(v(i)) Then Continue For
                Dim code As Integer = Type.GetTypeCode(v(i).GetType())
                kinds(i) = Math.Max(kinds(i), If(code <= TypeCode.UInt64, 0, If(code <= TypeCode.Decimal, 1, If(code = TypeCode.DateTime, 2, 3))))
            Next
        Next
        w.Write(CByte(&H81))
        w.Write(CUShort(n))
        For i As Integer = 0 To n - 1
            w.Write(0) ' user type
            w.Write(CUShort(1)) ' nullable
            Select Case kinds(i)
                Case 0 : w.Write(New Byte() {&H26, 8})
                Case 1 : w.Write(New Byte() {&H6D, 8})
                Case 2 : w.Write(New Byte() {&H6F, 8})
                Case 3 : w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}) ' 8000 bytes, Latin1_General_CI_AS
            End Select
            BVarchar(w, r.GetName(i))
        Next
        For Each v As Object() In rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To n - 1
                If IsDBNull(v(i)) Then
                    If kinds(i) = 3 Then w.Write(CUShort(&HFFFF)) Else w.Write(CByte(0))
                    Continue For
                End If
                If kinds(i) < 3 Then w.Write(CByte(8))
                Select Case kinds(i)
                    Case 0 : w.Write(Convert.ToInt64(v(i)))
                    Case 1 : w.Write(Convert.ToDouble(v(i)))
                    Case 2
                        Dim d As Date = Convert.ToDateTime(v(i))
                        w.Write((d.Date - New Date(1900, 1, 1)).Days)
                        w.Write(CInt(d.TimeOfDay.TotalMilliseconds * 0.3))
                    Case 3
                        Dim b As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(v(i), Globalization.CultureInfo.InvariantCulture))
                        w.Write(CUShort(b.Length))
                        w.Write(b)
                End Select
            Next
        Next
        Done(w, 1, rows.Count)
    End Sub

    Sub Done(w As BinaryWriter, status As Integer, count As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(status Or If(count >= 0, &H10, 0)))
        w.Write(CUShort(0))
        w.Write(Math.Max(count, 0L))
    End Sub

    Sub ErrorToken(w As BinaryWriter, number As Integer, severity As Byte, text As String)
        Token(w, &HAA, Sub()
                           w.Write(number)
                           w.Write(New Byte() {1, severity})
                           w.Write(CUShort(text.Length))
                           w.Write(Encoding.Unicode.GetBytes(text))
                           BVarchar(w, "lightbox-tds")
                           BVarchar(w, "")
                           w.Write(1) ' line
                       End Sub)
    End Sub

    Sub EnvChange(w As BinaryWriter, type As Byte, value As String, old As String)
        Token(w, &HE3, Sub()
                           w.Write(type)
                           BVarchar(w, value)
                           BVarchar(w, old)
                       End Sub)
    End Sub

    ' A token with a 2-byte length before its body.
    Sub Token(w As BinaryWriter, type As Byte, body As Action)
        w.Write(type)
        Dim at As Integer = CInt(w.BaseStream.Position)
        w.Write(CUShort(0))
        body()
        Dim e As Integer = CInt(w.BaseStream.Position)
        w.Seek(at, SeekOrigin.Begin)
        w.Write(CUShort(e - at - 2))
        w.Seek(e, SeekOrigin.Begin)
    End Sub

    Sub BVarchar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    ' A LOGIN7 string: its offset and length (in characters) are at position at.
    Function Field(msg As Byte(), at As Integer) As String
        Return Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, at), BitConverter.ToUInt16(msg, at + 2) * 2)
    End Function

    ' A whole message (its packets up to end-of-message); Nothing when the client has closed.
    Function ReadMessage(s As Stream, ByRef type As Integer) As Byte()
        Dim m As New MemoryStream, h(7) As Byte
        Do
            If Not ReadFull(s, h) Then Return Nothing
            type = h(0)
            Dim part(h(2) * 256 + h(3) - 9) As Byte
            If Not ReadFull(s, part) Then Return Nothing
            m.Write(part, 0, part.Length)
        Loop Until (h(1) And 1) = 1
        Return m.ToArray()
    End Function

    Function ReadFull(s As Stream, b As Byte()) As Boolean
        Dim got As Integer = 0
        While got < b.Length
            Dim k As Integer = s.Read(b, got, b.Length - got)
            If k = 0 Then Return False
            got += k
        End While
        Return True
    End Function

    ' Sends a reply as packets of type 4 (tabular result) no bigger than the packet size.
    Sub Send(s As Stream, data As Byte(), size As Integer)
        Dim at As Integer = 0, id As Integer = 1
        Do
            Dim n As Integer = Math.Min(size - 8, data.Length - at)
            Dim last As Boolean = at + n = data.Length
            s.Write(New Byte() {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 51, CByte(id And 255), 0}, 0, 8)
            s.Write(data, at, n)
            at += n
            id += 1
        Loop Until at = data.Length
    End Sub
End Module
