' Part of the SQL Server stand-in (see Server.vb): TDS tokens out, RPC parameters in, column
' types from the SQLite schema, and the T-SQL that SQLite reads otherwise.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>
''' A tabular response being written, token by token.
''' </summary>
Class Tokens
    Private ReadOnly Buf As New MemoryStream
    Private ReadOnly W As New BinaryWriter(Buf)

    Function ToArray() As Byte()
        Return Buf.ToArray
    End Function

    Shared Function BVarChar(s As String) As Byte()
        Return {CByte(s.Length)}.Concat(Encoding.Unicode.GetBytes(s)).ToArray
    End Function

    Shared Function UsVarChar(s As String) As Byte()
        Return BitConverter.GetBytes(CUShort(s.Length)).Concat(Encoding.Unicode.GetBytes(s)).ToArray
    End Function

    Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        W.Write(CByte(&HE3))
        W.Write(CUShort(1 + newValue.Length + oldValue.Length))
        W.Write(type)
        W.Write(newValue)
        W.Write(oldValue)
    End Sub

    Sub LoginAck()
        Dim name = BVarChar("SQL Server stand-in")
        W.Write(CByte(&HAD))
        W.Write(CUShort(1 + 4 + name.Length + 4))
        W.Write(New Byte() {1, &H74, 0, 0, 4})
        W.Write(name)
        W.Write(New Byte() {16, 0, 0, 0})
    End Sub

    Sub Done(status As Integer, curCmd As Integer, count As Long, Optional token As Byte = &HFD)
        W.Write(token)
        W.Write(CUShort(status))
        W.Write(CUShort(curCmd))
        W.Write(count)
    End Sub

    Sub ReturnStatus(value As Integer)
        W.Write(CByte(&H79))
        W.Write(value)
    End Sub

    Sub [Error](number As Integer, message As String)
        Dim text = UsVarChar(message), server = BVarChar("stand-in"), proc = BVarChar("")
        W.Write(CByte(&HAA))
        W.Write(CUShort(6 + text.Length + server.Length + proc.Length + 4))
        W.Write(number)
        W.Write(New Byte() {1, 16})
        W.Write(text)
        W.Write(server)
        W.Write(proc)
        W.Write(1)
    End Sub

    Sub ColMetadata(columns As List(Of Column))
        W.Write(CByte(&H81))
        W.Write(CUShort(columns.Count))
        For Each c In columns
            W.Write(0)
            W.Write(CUShort(If(c.Nullable, 1, 0)))
            Select Case c.Kind
                Case "nvarchar", "varchar", "varbinary"
                    W.Write(CByte(If(c.Kind = "nvarchar", &HE7, If(c.Kind = "varchar", &HA7, &HA5))))
                    W.Write(CUShort(If(c.Size = -1, &HFFFF, If(c.Kind = "nvarchar", 2, 1) * c.Size)))
                    If c.Kind <> "varbinary" Then W.Write(Session.Collation)
                Case "image"
                    W.Write(CByte(&H22))
                    W.Write(Integer.MaxValue)
                    W.Write(CByte(1))
                    W.Write(UsVarChar(c.Table))
                Case Else
                    Dim type = FixedTypes(c.Kind)
                    If c.Fixed Then
                        W.Write(CByte(type.Item3))
                    Else
                        W.Write(CByte(type.Item1))
                        W.Write(CByte(type.Item2))
                    End If
            End Select
            W.Write(BVarChar(c.Name))
        Next
    End Sub

    ''' <summary>
    ''' The fixed-length types: TDS type when nullable, length, TDS type when NOT NULL (0: none).
    ''' </summary>
    Public Shared ReadOnly FixedTypes As New Dictionary(Of String, (Integer, Integer, Integer)) From {
        {"int", (&H26, 4, &H38)}, {"smallint", (&H26, 2, &H34)}, {"tinyint", (&H26, 1, &H30)}, {"bigint", (&H26, 8, &H7F)},
        {"bit", (&H68, 1, &H32)}, {"float", (&H6D, 8, &H3E)}, {"datetime", (&H6F, 8, &H3D)}, {"uniqueidentifier", (&H24, 16, 0)}}

    Sub Row(columns As List(Of Column), values As Object())
        W.Write(CByte(&HD1))
        For i = 0 To columns.Count - 1
            Dim c = columns(i), v = values(i)
            If TypeOf v Is DBNull Then v = Nothing
            Select Case c.Kind
                Case "nvarchar", "varchar", "varbinary"
                    Dim data = If(v Is Nothing, Nothing, If(c.Kind = "varbinary", ToBytes(v), If(c.Kind = "nvarchar", Encoding.Unicode, Encoding.Latin1).GetBytes(ToText(v))))
                    If c.Size <> -1 Then
                        W.Write(CUShort(If(data Is Nothing, &HFFFF, data.Length)))
                        If data IsNot Nothing Then W.Write(data)
                    ElseIf data Is Nothing Then
                        W.Write(ULong.MaxValue)
                    Else
                        W.Write(CULng(data.Length))
                        If data.Length > 0 Then W.Write(data.Length) : W.Write(data)
                        W.Write(0)
                    End If
                Case "image"
                    If v Is Nothing Then
                        W.Write(CByte(0))
                    Else
                        Dim data = ToBytes(v)
                        W.Write(CByte(16))
                        W.Write(New Byte(23) {})
                        W.Write(data.Length)
                        W.Write(data)
                    End If
                Case Else
                    If v Is Nothing Then
                        W.Write(CByte(0))
                        Continue For
                    End If
                    Dim length = FixedTypes(c.Kind).Item2
                    If Not c.Fixed Then W.Write(CByte(length))
                    Select Case c.Kind
                        Case "bit" : W.Write(If(ToBool(v), CByte(1), CByte(0)))
                        Case "float" : W.Write(Convert.ToDouble(v, CultureInfo.InvariantCulture))
                        Case "uniqueidentifier" : W.Write(If(TypeOf v Is Byte(), New Guid(CType(v, Byte())), Guid.Parse(ToText(v))).ToByteArray)
                        Case "datetime"
                            Dim d = If(TypeOf v Is String, Date.Parse(CStr(v), CultureInfo.InvariantCulture), Convert.ToDateTime(v))
                            W.Write((d.Date - #1900-01-01#).Days)
                            W.Write(CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                        Case Else : W.Write(BitConverter.GetBytes(Convert.ToInt64(If(TypeOf v Is String, Long.Parse(CStr(v)), v))), 0, length)
                    End Select
            End Select
        Next
    End Sub

    Shared Function ToText(v As Object) As String
        Return If(TypeOf v Is Byte(), Encoding.UTF8.GetString(CType(v, Byte())), Convert.ToString(v, CultureInfo.InvariantCulture))
    End Function

    Shared Function ToBytes(v As Object) As Byte()
        Return If(TypeOf v Is Byte(), CType(v, Byte()), Encoding.UTF8.GetBytes(ToText(v)))
    End Function

    Shared Function ToBool(v As Object) As Boolean
        If TypeOf v Is String Then Return CStr(v) = "1" OrElse String.Equals(CStr(v), "true", StringComparison.OrdinalIgnoreCase)
        Return Convert.ToInt64(v) <> 0
    End Function
End Class

''' <summary>
''' Reads the parameters of an RPC request.
''' </summary>
Class WireReader
    Private ReadOnly Msg As Byte()
    Public Pos As Integer

    Sub New(msg As Byte(), pos As Integer)
        Me.Msg = msg
        Me.Pos = pos
    End Sub

    Function Bytes(n As Integer) As Byte()
        Dim b = Msg.Skip(Pos).Take(n).ToArray
        Pos += n
        Return b
    End Function

    Function [Byte]() As Integer
        Pos += 1
        Return Msg(Pos - 1)
    End Function

    Function Word() As Integer
        Return BitConverter.ToUInt16(Bytes(2), 0)
    End Function

    Function Text(byteCount As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(byteCount))
    End Function

    ''' <summary>
    ''' One typed value (TYPE_INFO then data), as SQLite takes it; Nothing for NULL.
    ''' </summary>
    Function Value() As Object
        Dim type = [Byte]()
        Select Case type
            Case &H26, &H68, &H6D, &H6F, &H24
                [Byte]()
                Dim n = [Byte]()
                If n = 0 Then Return Nothing
                Dim b = Bytes(n)
                Select Case type
                    Case &H26 : Return If(n = 1, b(0), If(n = 2, BitConverter.ToInt16(b, 0), If(n = 4, BitConverter.ToInt32(b, 0), BitConverter.ToInt64(b, 0))))
                    Case &H68 : Return CLng(b(0))
                    Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case &H24 : Return New Guid(b).ToString
                    Case Else
                        Dim d = If(n = 4, #1900-01-01#.AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2)),
                                          #1900-01-01#.AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(BitConverter.ToUInt32(b, 4) / 0.3))
                        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
                End Select
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                Dim max = Word()
                Dim binary = type = &HA5 OrElse type = &HAD
                If Not binary Then Bytes(5)
                Dim data As Byte()
                If max = &HFFFF Then
                    data = Plp()
                Else
                    Dim n = Word()
                    data = If(n = &HFFFF, Nothing, Bytes(n))
                End If
                If data Is Nothing OrElse binary Then Return data
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode, Encoding.Latin1).GetString(data)
            Case Else
                ' Parameters of other TDS types, such as decimal, money, date, time or datetime2,
                ' end the request here with an error, where SQL Server accepts them.
                Throw New NotSupportedException("parameter type 0x" & type.ToString("X2"))
        End Select
    End Function

    ''' <summary>
    ''' A partially length-prefixed value: total length, then chunks up to one of length 0.
    ''' </summary>
    Function Plp() As Byte()
        If BitConverter.ToUInt64(Bytes(8), 0) = ULong.MaxValue Then Return Nothing
        Dim data As New MemoryStream
        Do
            Dim chunk = BitConverter.ToInt32(Bytes(4), 0)
            If chunk = 0 Then Return data.ToArray
            data.Write(Bytes(chunk), 0, chunk)
        Loop
    End Function
End Class

''' <summary>
''' A result column as TDS describes it, typed by the declared type of the table column it comes
''' from, else by its values.
''' </summary>
Class Column
    Public Name As String, Kind As String, Size As Integer, Nullable As Boolean = True, Table As String = ""

    ''' <summary>
    ''' A NOT NULL column of a fixed-length type goes as that type, with no length before its values.
    ''' </summary>
    ReadOnly Property Fixed As Boolean
        Get
            Return Not Nullable AndAlso Tokens.FixedTypes.ContainsKey(Kind) AndAlso Tokens.FixedTypes(Kind).Item3 <> 0
        End Get
    End Property

    ''' <summary>
    ''' Read while the reader stands on its result set: the declared type and nullability of each
    ''' column that comes from a table.
    ''' </summary>
    Shared Function Describe(rdr As SqliteDataReader, cn As SqliteConnection) As List(Of Column)
        Dim schema = rdr.GetSchemaTable()
        Dim columns As New List(Of Column)
        For i = 0 To rdr.FieldCount - 1
            Dim c As New Column With {.Name = rdr.GetName(i)}
            Dim table = TryCast(schema.Rows(i)("BaseTableName"), String)
            If Not String.IsNullOrEmpty(table) Then
                Using cmd As New SqliteCommand("SELECT type, ""notnull"" FROM pragma_table_info(@t) WHERE name = @c COLLATE NOCASE", cn)
                    cmd.Parameters.AddWithValue("@t", table)
                    cmd.Parameters.AddWithValue("@c", schema.Rows(i)("BaseColumnName"))
                    Using info = cmd.ExecuteReader()
                        If info.Read() Then
                            c.Declare(info.GetString(0))
                            ' Only columns read straight from a table get their nullability; every
                            ' other result column is described as nullable, unlike SQL Server,
                            ' which also derives it for expressions.
                            c.Nullable = info.GetInt64(1) = 0
                            c.Table = table
                        End If
                    End Using
                End Using
            End If
            columns.Add(c)
        Next
        Return columns
    End Function

    Sub [Declare](type As String)
        Dim m = Regex.Match(type.ToLowerInvariant, "^\s*(\w+)\s*(?:\(\s*(\d+))?")
        Dim name = m.Groups(1).Value
        Size = If(m.Groups(2).Success, Integer.Parse(m.Groups(2).Value), -1)
        Select Case name
            Case "int", "integer" : Kind = "int"
            Case "smallint", "tinyint", "bigint", "bit", "datetime", "float", "uniqueidentifier", "image" : Kind = name
            ' Date, smalldatetime and datetime2 columns go out as datetime, rounded to its
            ' 1/300-second steps, where SQL Server sends each of these types in its own format.
            Case "smalldatetime", "date", "datetime2" : Kind = "datetime"
            ' Real, decimal, numeric and money columns go out as an 8-byte float, so the client
            ' reads a Double where SQL Server would give a Single, a Decimal or a money value.
            Case "real", "decimal", "numeric", "money" : Kind = "float"
            Case "nvarchar", "nchar", "ntext" : Kind = "nvarchar"
            ' Char and nchar columns are described as varchar and nvarchar, and SQLite keeps the
            ' values as inserted, so they come back without the trailing spaces SQL Server pads
            ' them with.
            Case "varchar", "char", "text" : Kind = "varchar"
            Case "varbinary", "binary" : Kind = "varbinary"
        End Select
        If Size > If(Kind = "nvarchar", 4000, 8000) Then Size = -1
    End Sub

    ''' <summary>
    ''' The columns with no declared type take the type of their values.
    ''' </summary>
    Shared Sub Settle(columns As List(Of Column), rows As List(Of Object()))
        For i = 0 To columns.Count - 1
            Dim c = columns(i)
            If c.Kind IsNot Nothing Then Continue For
            Dim values = rows.Select(Function(r) r(i)).Where(Function(v) v IsNot Nothing AndAlso Not TypeOf v Is DBNull).ToList
            If values.Count > 0 AndAlso values.All(Function(v) TypeOf v Is Long) Then
                c.Kind = If(values.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), "int", "bigint")
            ElseIf values.Count > 0 AndAlso values.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then
                c.Kind = "float"
            ElseIf values.Count > 0 AndAlso values.All(Function(v) TypeOf v Is Byte()) Then
                c.Kind = "varbinary"
                c.Size = -1
            Else
                ' A column with no typed declaration and no values, or only NULLs, becomes
                ' nvarchar(4000) whatever its expression yields, unlike SQL Server, which types it
                ' from the query itself.
                c.Kind = "nvarchar"
                c.Size = If(values.Any(Function(v) Tokens.ToText(v).Length > 4000), -1, 4000)
            End If
        Next
    End Sub
End Class

''' <summary>
''' Rewrites the T-SQL that SQLite reads otherwise; the client's SQL itself is left as sent.
''' </summary>
Module TSql
    Private Const Options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    ''' <summary>
    ''' A nested join, "A INNER JOIN B INNER JOIN C ON c1 ON c2": with inner joins only, its two
    ''' conditions can stand together on the last join.
    ''' </summary>
    Private ReadOnly NestedJoin As New Regex("\bON\s+((?:(?!\b(?:ON|JOIN|WHERE|UNION)\b).)+?)\s+ON\b", Options)

    Function Rewrite(sql As String, params As Dictionary(Of String, Object), ByRef schemaOnly As Boolean) As String
        ' CommandBehavior.SchemaOnly: the column metadata alone.
        schemaOnly = Regex.IsMatch(sql, "\bSET\s+FMTONLY\s+ON\b", Options)
        sql = Regex.Replace(sql, "\bSET\s+FMTONLY\s+O(N|FF)\s*;?", "", Options)

        ' A "DECLARE @x INT ... SET @x = value" preamble: the values are bound as parameters.
        sql = Regex.Replace(sql, "\bDECLARE\s+@\w+\s+\w+", "", Options)
        sql = Regex.Replace(sql, "\bSET\s+(@\w+)\s*=\s*('[^']*'|[^\s;]+)",
            Function(m)
                Dim literal = m.Groups(2).Value, number As Long
                params(m.Groups(1).Value) = If(literal.StartsWith("'"), literal.Trim("'"c), If(Long.TryParse(literal, number), CObj(number), literal))
                Return ""
            End Function, Options)

        ' A max type is declared with no length, which Column.Declare reads as max.
        sql = Regex.Replace(sql, "\b(n?varchar|varbinary)\s*\(\s*max\s*\)", "$1", Options)
        sql = Regex.Replace(sql, "\bSELECT\s+TOP\s+(\d+)\s+([^;]*?)\s*(;|$)", "SELECT $2 LIMIT $1$3", Options)
        Do While NestedJoin.IsMatch(sql)
            sql = NestedJoin.Replace(sql, "ON ($1) AND", 1)
        Loop
        ' This view has only TABLE_NAME, COLUMN_NAME and COLUMN_DEFAULT, for the tables of the
        ' current catalog, unlike SQL Server's INFORMATION_SCHEMA.COLUMNS with its full set of
        ' columns.
        Return Regex.Replace(sql, "\bINFORMATION_SCHEMA\.COLUMNS\b",
            "(SELECT m.name AS TABLE_NAME, c.name AS COLUMN_NAME, c.dflt_value AS COLUMN_DEFAULT " &
            "FROM sqlite_master m, pragma_table_info(m.name) c WHERE m.type = 'table')", Options)
    End Function
End Module
