' Stand-in for SQL Server, not SQL Server: a small TDS 7.4 server on 127.0.0.1 that runs the
' statements it receives on SQLite, one in-memory database per catalog, so that RenvoLin's own
' SqlClient code runs unchanged. Usage: SqlServer <port> [sample.sql]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Server

    ''' <summary>
    ''' One open SQLite connection per catalog, names compared without case. Statements on a
    ''' catalog run one at a time under a lock on its connection.
    ''' </summary>
    Public ReadOnly Catalogs As New Dictionary(Of String, SqliteConnection)(StringComparer.OrdinalIgnoreCase)

    Sub Main(args As String())
        For Each schema In Directory.GetFiles(AppContext.BaseDirectory, "multimax*.sql")
            Dim cn As New SqliteConnection("Data Source=:memory:")
            cn.Open()
            RunScript(cn, File.ReadAllText(schema))
            Catalogs(Path.GetFileNameWithoutExtension(schema)) = cn
        Next
        If args.Length > 1 Then LoadSample(args(1))

        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & args(0))
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Sub RunScript(cn As SqliteConnection, sql As String)
        Using cmd As New SqliteCommand(sql, cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' A sample script: lines "USE catalog" choose the catalog that the statements after them go to.
    ''' </summary>
    Sub LoadSample(file As String)
        Dim catalog = "multimax", sb As New StringBuilder
        For Each line In IO.File.ReadAllLines(file).Append("USE multimax")
            Dim m = RegularExpressions.Regex.Match(line, "^\s*USE\s+(\w+)\s*;?\s*$", RegularExpressions.RegexOptions.IgnoreCase)
            If m.Success Then
                If sb.Length > 0 Then RunScript(Catalogs(catalog), sb.ToString)
                catalog = m.Groups(1).Value
                sb.Clear()
            Else
                sb.AppendLine(line)
            End If
        Next
    End Sub

    Sub Serve(client As TcpClient)
        Try
            Using client
                Dim session As New Session(client.GetStream())
                session.Run()
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("connection closed: " & ex.Message)
        End Try
    End Sub

End Module

''' <summary>
''' One client connection: TDS packets in, tokens out.
''' </summary>
Class Session
    Private ReadOnly Net As Stream
    Private PacketSize As Integer = 4096
    Private Catalog As SqliteConnection
    Private PacketId As Byte

    ' SQL_Latin1_General_CP1_CI_AS: LCID 1033, sort order 52 (code page 1252).
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub New(net As Stream)
        Me.Net = net
    End Sub

    Sub Run()
        Do
            Dim type As Byte
            Dim msg = ReadMessage(type)
            If msg Is Nothing Then Return
            Select Case type
                Case &H12 : Send(Prelogin())
                Case &H10 : Send(Login(msg))
                Case &H1 : Send(Batch(msg))
                Case &H3 : Send(Rpc(msg))
                Case &H6
                    Dim t As New Tokens
                    t.Done(&H20, 0, 0)
                    Send(t.ToArray)
            End Select
        Loop
    End Sub

    ''' <summary>
    ''' The payload of one message, read packet by packet up to the end-of-message bit; Nothing when
    ''' the client has gone.
    ''' </summary>
    Function ReadMessage(ByRef type As Byte) As Byte()
        Dim body As New MemoryStream
        Do
            Dim header = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim length = header(2) * 256 + header(3)
            body.Write(ReadExactly(length - 8), 0, length - 8)
            If (header(1) And 1) = 1 Then Return body.ToArray
        Loop
    End Function

    Function ReadExactly(count As Integer) As Byte()
        Dim buf(count - 1) As Byte, got = 0
        While got < count
            Dim n = Net.Read(buf, got, count - got)
            If n = 0 Then Return Nothing
            got += n
        End While
        Return buf
    End Function

    ''' <summary>
    ''' Sends a tabular response, cut into packets of the negotiated size.
    ''' </summary>
    Sub Send(data As Byte())
        Dim pos = 0
        Do
            Dim chunk = Math.Min(PacketSize - 8, data.Length - pos)
            Dim last = pos + chunk >= data.Length
            Dim length = chunk + 8
            PacketId = CByte((PacketId + 1) And &HFF)
            Net.Write({&H4, If(last, CByte(1), CByte(0)), CByte(length >> 8), CByte(length And &HFF), 0, &H33, PacketId, 0}, 0, 8)
            Net.Write(data, pos, chunk)
            pos += chunk
            If last Then Exit Do
        Loop
        Net.Flush()
    End Sub

    ''' <summary>
    ''' PRELOGIN answer: version, encryption not supported, no instance, no thread id, no MARS.
    ''' </summary>
    Function Prelogin() As Byte()
        Dim options = {(0, New Byte() {16, 0, 0, 0, 0, 0}), (1, New Byte() {2}), (2, New Byte() {0}), (3, New Byte() {}), (4, New Byte() {0})}
        Dim head As New List(Of Byte), body As New List(Of Byte)
        Dim offset = options.Length * 5 + 1
        For Each o In options
            head.AddRange({CByte(o.Item1), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(o.Item2.Length)})
            body.AddRange(o.Item2)
            offset += o.Item2.Length
        Next
        head.Add(&HFF)
        Return head.Concat(body).ToArray
    End Function

    ''' <summary>
    ''' LOGIN7: SQL and integrated logins alike are taken without checking a password; the catalog
    ''' named in the login chooses the database.
    ''' </summary>
    Function Login(msg As Byte()) As Byte()
        PacketSize = BitConverter.ToInt32(msg, 8)
        Dim offset = BitConverter.ToUInt16(msg, 68), length = BitConverter.ToUInt16(msg, 70)
        Dim name = Encoding.Unicode.GetString(msg, offset, length * 2)
        If name = "" Then name = "multimax"
        Dim t As New Tokens
        If Not Catalogs.TryGetValue(name, Catalog) Then
            t.Error(4060, "Cannot open database """ & name & """ requested by the login. The login failed.")
            t.Done(2, 0, 0)
            Return t.ToArray
        End If
        t.EnvChange(1, Tokens.BVarChar(name), Tokens.BVarChar("master"))
        t.EnvChange(7, New Byte() {5}.Concat(Collation).ToArray, New Byte() {0})
        t.EnvChange(4, Tokens.BVarChar(PacketSize.ToString), Tokens.BVarChar("4096"))
        t.LoginAck()
        t.Done(0, 0, 0)
        Return t.ToArray
    End Function

    ''' <summary>
    ''' The offset past ALL_HEADERS, which start every SQL batch and RPC request.
    ''' </summary>
    Shared Function SkipHeaders(msg As Byte()) As Integer
        Return BitConverter.ToInt32(msg, 0)
    End Function

    Function Batch(msg As Byte()) As Byte()
        Dim start = SkipHeaders(msg)
        Return Execute(Encoding.Unicode.GetString(msg, start, msg.Length - start), New Dictionary(Of String, Object), False)
    End Function

    ''' <summary>
    ''' RPC: sp_executesql (id 10) with its statement, declarations and parameters, or a stored
    ''' procedure of the stand-in by name.
    ''' </summary>
    Function Rpc(msg As Byte()) As Byte()
        Dim r As New WireReader(msg, SkipHeaders(msg))
        Dim nameLength = r.Word()
        Dim proc = If(nameLength = &HFFFF, "#" & r.Word(), r.Text(nameLength * 2))
        r.Word()
        Dim args As New List(Of KeyValuePair(Of String, Object))
        While r.Pos < msg.Length AndAlso msg(r.Pos) <> &H80 AndAlso msg(r.Pos) <> &HFF
            Dim name = r.Text(r.Byte * 2)
            r.Byte()
            args.Add(New KeyValuePair(Of String, Object)(name, r.Value))
        End While
        ' sp_executesql's statement and declarations come first; the parameters follow them.
        Dim params = args.Skip(If(proc = "#10", 2, 0)).ToDictionary(Function(a) a.Key, Function(a) a.Value)
        If proc = "#10" Then Return Execute(CStr(args(0).Value), params, True)
        If Not Procedures.ContainsKey(proc) Then
            Dim t As New Tokens
            t.Error(2812, "Could not find stored procedure '" & proc & "'.")
            t.Done(2, 0, 0, &HFE)
            Return t.ToArray
        End If
        Return Execute(Procedures(proc), params, True)
    End Function

    ''' <summary>
    ''' The stored procedures that the library calls, as statements of the stand-in over its tables.
    ''' </summary>
    Shared ReadOnly Procedures As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"NextSSNQuery", "SELECT MIN(n) FROM (SELECT @FirstSSNParam AS n UNION SELECT SSN + 1 FROM CardInfoTable WHERE SSN >= @FirstSSNParam) " &
            "WHERE n <= @LastSSNParam AND n NOT IN (SELECT SSN FROM CardInfoTable WHERE SSN IS NOT NULL)"},
        {"NextCredentialCodeQuery", "SELECT MIN(n) FROM (SELECT 1 AS n UNION SELECT CredentialCode + 1 FROM CardInfoTable WHERE CardNumber = @CardNumberParam) " &
            "WHERE n <= @MaxCredentialParam AND n NOT IN (SELECT CredentialCode FROM CardInfoTable WHERE CardNumber = @CardNumberParam AND CredentialCode IS NOT NULL)"}}

    ''' <summary>
    ''' Runs T-SQL on the catalog and answers with its result sets and row counts, or with an
    ''' ERROR token carrying SQLite's message.
    ''' </summary>
    Function Execute(sql As String, params As Dictionary(Of String, Object), rpc As Boolean) As Byte()
        Dim t As New Tokens
        Dim doneToken As Byte = If(rpc, CByte(&HFE), CByte(&HFD))
        Try
            Dim schemaOnly As Boolean
            sql = TSql.Rewrite(sql, params, schemaOnly)
            SyncLock Catalog
                Using cmd As New SqliteCommand(sql, Catalog)
                    For Each p In params
                        cmd.Parameters.AddWithValue(p.Key, If(p.Value, DBNull.Value))
                    Next
                    Using rdr = cmd.ExecuteReader()
                        Do
                            If rdr.FieldCount > 0 Then
                                Dim columns = Column.Describe(rdr, Catalog)
                                Dim rows As New List(Of Object())
                                While rdr.Read()
                                    Dim values(rdr.FieldCount - 1) As Object
                                    rdr.GetValues(values)
                                    rows.Add(values)
                                End While
                                Column.Settle(columns, rows)
                                t.ColMetadata(columns)
                                If Not schemaOnly Then
                                    For Each row In rows
                                        t.Row(columns, row)
                                    Next
                                End If
                                t.Done(&H11, &HC1, If(schemaOnly, 0, rows.Count), If(rpc, CByte(&HFF), CByte(&HFD)))
                            End If
                        Loop While rdr.NextResult()
                        If rpc Then t.ReturnStatus(0)
                        t.Done(If(rdr.RecordsAffected >= 0, &H10, 0), &HC3, Math.Max(rdr.RecordsAffected, 0), doneToken)
                    End Using
                End Using
            End SyncLock
        Catch ex As Exception
            t = New Tokens
            t.Error(50000, ex.Message)
            t.Done(2, 0, 0, doneToken)
        End Try
        Return t.ToArray
    End Function

End Class
