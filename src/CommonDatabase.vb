' Shared helpers for reaching SQL Server and other OLE DB sources and for turning database values
' into plain .NET values. Connection strings come from GetCnString and the other builders, and
' GetTableChecksum and GetCreateTableSQL open their own connections from it. GetSQLServerList asks
' the ODBC driver which servers it can see. The Safe* converters turn Nothing, DBNull or bad input
' into a fixed fallback instead of throwing, and SafeNullInt and SafeLong first screen text
' through IsNumericNoEx. DbTypeMap is module-wide state that stays empty until LoadDbTypeMap runs.
Option Explicit On
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Module CommonDatabase

    ''' <summary>
    ''' ODBC handles are passed as 32-bit Integer values; GetSQLServerList allocates an environment
    ''' and a connection only long enough for one browse call and then frees them.
    ''' </summary>
    Private Declare Function SQLAllocConnect Lib "odbc32.dll" (ByVal henv As Integer, ByRef phdbc As Integer) As Integer
    Private Declare Function SQLAllocEnv Lib "odbc32.dll" (ByRef phenv As Integer) As Integer
    Private Declare Function SQLBrowseConnect Lib "odbc32.dll" (ByVal hdbc As Integer, ByVal szConnStrIn As String, ByVal cbConnStrIn As Integer, ByVal szConnStrOut As String, ByVal cbConnStrOutMax As Integer, ByRef pcbconnstrout As Integer) As Integer
    Private Declare Function SQLDisconnect Lib "odbc32.dll" (ByVal hdbc As Integer) As Integer
    Private Declare Function SQLError Lib "odbc32.dll" (ByVal henv As Integer, ByVal hdbc As Integer, ByVal hstmt As Integer, ByVal szSqlState As String, ByRef pfNativeError As Integer, ByVal szErrorMsg As String, ByVal cbErrorMsgMax As Integer, ByRef pcbErrorMsg As Integer) As Integer
    Private Declare Function SQLFreeConnect Lib "odbc32.dll" (ByVal hdbc As Integer) As Integer
    Private Declare Function SQLFreeEnv Lib "odbc32.dll" (ByVal henv As Integer) As Integer

    ''' <summary>
    ''' A lookup through the indexer for a type with no entry throws KeyNotFoundException, including
    ''' every lookup made before LoadDbTypeMap has run.
    ''' </summary>
    Public DbTypeMap As New Dictionary(Of System.Type, DbType)

    ''' <summary>
    ''' Each nullable form maps to the same DbType as its underlying type, Char goes to
    ''' StringFixedLength and a byte array to Binary; calling it again only rewrites the same
    ''' entries.
    ''' </summary>
    Public Sub LoadDbTypeMap()
        DbTypeMap(GetType([Byte])) = DbType.Byte
        DbTypeMap(GetType([SByte])) = DbType.SByte
        DbTypeMap(GetType([Int16])) = DbType.Int16
        DbTypeMap(GetType([UInt16])) = DbType.UInt16
        DbTypeMap(GetType([Int32])) = DbType.Int32
        DbTypeMap(GetType([UInt32])) = DbType.UInt32
        DbTypeMap(GetType([Int64])) = DbType.Int64
        DbTypeMap(GetType([UInt64])) = DbType.UInt64
        DbTypeMap(GetType([Single])) = DbType.Single
        DbTypeMap(GetType([Double])) = DbType.Double
        DbTypeMap(GetType([Decimal])) = DbType.[Decimal]
        DbTypeMap(GetType([Boolean])) = DbType.[Boolean]
        DbTypeMap(GetType([String])) = DbType.[String]
        DbTypeMap(GetType([Char])) = DbType.StringFixedLength
        DbTypeMap(GetType(Guid)) = DbType.Guid
        DbTypeMap(GetType([DateTime])) = DbType.DateTime
        DbTypeMap(GetType([DateTimeOffset])) = DbType.DateTimeOffset
        DbTypeMap(GetType(Byte())) = DbType.Binary
        DbTypeMap(GetType([Byte]?)) = DbType.[Byte]
        DbTypeMap(GetType(SByte?)) = DbType.SByte
        DbTypeMap(GetType(Int16?)) = DbType.Int16
        DbTypeMap(GetType(UInt16?)) = DbType.UInt16
        DbTypeMap(GetType(Int32?)) = DbType.Int32
        DbTypeMap(GetType(UInt32?)) = DbType.UInt32
        DbTypeMap(GetType(Int64?)) = DbType.Int64
        DbTypeMap(GetType(UInt64?)) = DbType.UInt64
        DbTypeMap(GetType(Single?)) = DbType.Single
        DbTypeMap(GetType(Double?)) = DbType.Double
        DbTypeMap(GetType(Decimal?)) = DbType.[Decimal]
        DbTypeMap(GetType([Boolean]?)) = DbType.[Boolean]
        DbTypeMap(GetType([Char]?)) = DbType.StringFixedLength
        DbTypeMap(GetType(Guid?)) = DbType.Guid
        DbTypeMap(GetType([DateTime]?)) = DbType.DateTime
        DbTypeMap(GetType([DateTimeOffset]?)) = DbType.DateTimeOffset
    End Sub

    ''' <summary>
    ''' Index i in the returned list matches reader ordinal i, so the list can be used to look up a
    ''' column's position; a reader with no columns gives an empty list.
    ''' </summary>
    Public Function GetSqlDataReaderColumns(ByVal rdr As SqlDataReader) As List(Of String)
        Dim ls As New List(Of String)

        For i As Integer = 0 To rdr.FieldCount - 1
            ls.Add(rdr.GetName(i))
        Next i

        Return ls
    End Function

    ''' <summary>
    ''' Concatenates every non-null value of every row of the query, one per line in column order,
    ''' then hashes that text with SHA-1 and returns it as hex text; row boundaries are not marked
    ''' in the text.
    ''' </summary>
    Public Function GetTableChecksum(ByVal server As String, ByVal database As String, ByVal sql As String) As String
        Dim cn As New SqlConnection(GetCnString(server, database))
        Dim cmd As New SqlCommand("", cn)

        Dim rdr As SqlDataReader
        Dim SHA1Prov = New System.Security.Cryptography.SHA1CryptoServiceProvider
        Dim SqlCheckSumBytes() As Byte
        Dim sb As New Text.StringBuilder

        Try
            cn.Open()
            cmd.CommandText = sql
            rdr = cmd.ExecuteReader()

            ' The buffer is sized once from FieldCount and reused, since GetValues overwrites each
            ' slot on every row.
            Dim vals(rdr.FieldCount - 1) As Object
            While rdr.Read()
                rdr.GetValues(vals)

                For i = 0 To vals.Length - 1
                    ' CStr takes no byte array, nor a value that is not IConvertible (a Guid or a
                    ' TimeSpan): bytes are written as hex, such a value as its ToString text.
                    If TypeOf vals(i) Is Byte() Then
                        sb.AppendLine(GetHexString(vals(i), -1, False))
                    ElseIf Not TypeOf vals(i) Is IConvertible Then
                        sb.AppendLine(vals(i).ToString)
                    ElseIf Not TypeOf vals(i) Is DBNull Then
                        ' DBNull passes the IConvertible test above, so this check is what gives a
                        ' null column no line at all rather than an empty one.
                        sb.AppendLine(CStr(vals(i)))
                    End If
                Next i
            End While
            rdr.Close()
            cn.Close()

            ' Encoding.ASCII turns each non-ASCII character into '?' before hashing, and a query
            ' with no rows still hashes the empty text.
            SqlCheckSumBytes = SHA1Prov.ComputeHash(Encoding.ASCII.GetBytes(sb.ToString))
            Return GetHexString(SqlCheckSumBytes, -1, False)

        Catch Ex As Exception
            ' Any failure in opening, querying or converting returns "" instead of throwing, so
            ' callers treat an empty result as failure.
            cn.Close()
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds an OLE DB string: an empty user name or the trusted flag selects integrated security,
    ''' otherwise UID and PWD are sent with a different Network Library value; all parts are
    ''' concatenated as given.
    ''' </summary>
    Public Function GetSQLConnectionString(ByVal server As String, ByVal userName As String, ByVal passWord As String, ByVal trustedConnection As Boolean, ByVal dataBase As String) As String
        If userName = "" Or trustedConnection Then
            Return "Provider=SQLOLEDB;Integrated Security=SSPI;Initial Catalog=" + dataBase + ";Data Source=" + server + ";Network Library=dbnmpntw"
        Else
            Return "Provider=SQLOLEDB;UID=" + userName + ";PWD=" + passWord + ";Initial Catalog=" + dataBase + ";Data Source=" + server + ";Network Library=dbmssocn"
        End If

    End Function

    ''' <summary>
    ''' Empty server means "(local)", SMSLogin forces SQL authentication with built-in credentials,
    ''' SQLAuth uses the supplied user and password, and otherwise integrated security is used.
    ''' </summary>
    Public Function GetCnString(ByVal server As String, Optional ByVal database As String = "multimax", Optional ByVal async As Boolean = False, Optional ByVal SQLAuth As Boolean = False, Optional ByVal SQLUsername As String = "", Optional SQLPassword As String = "", Optional ConnectionTimeout As Integer = 15, Optional SMSLogin As Boolean = False) As String
        Dim scsb As New SqlConnectionStringBuilder

        If server = "" Then
            server = "(local)"
        End If
        scsb.DataSource = server
        scsb.InitialCatalog = database

        ' This runs before the SQLAuth test so that SMSLogin overrides both the SQLAuth flag and
        ' any credentials the caller passed.
        If SMSLogin = True Then
            SQLAuth = True
            SQLUsername = "SQLSMSUser"
            SQLPassword = "YOUR_SQL_PASSWORD"
        End If

        If SQLAuth = True Then
            scsb.IntegratedSecurity = False
            scsb.UserID = SQLUsername
            scsb.Password = SQLPassword
        Else
            scsb.IntegratedSecurity = True
        End If

        ' ConnectTimeout is in seconds, so the default of 15 gives up on an unreachable server
        ' after 15 seconds.
        scsb.AsynchronousProcessing = async
        scsb.ConnectTimeout = ConnectionTimeout

        Return scsb.ConnectionString
    End Function

    ''' <summary>
    ''' Builds a CREATE TABLE script from column metadata only. Only varchar and nvarchar get a
    ''' length, "max" for the max types. For a table t with one int column Id, the result is
    ''' "CREATE TABLE t (", then a tab and "Id int", then ")".
    ''' </summary>
    Public Function GetCreateTableSQL(server As String, database As String, table As String) As String

        ' The connection is opened before the Try, so an open failure throws to the caller.
        Dim cn As New SqlConnection(GetCnString(server, database))
        cn.Open()

        Dim schemaTable As DataTable
        Dim dataReader As SqlDataReader
        Dim cmd As New SqlCommand("Select * From " & table, cn)

        Try
            ' SchemaOnly returns column metadata without reading rows; GetSchemaTable gives one
            ' row per column, carrying DataTypeName, ColumnSize, AllowDBNull and ColumnName.
            dataReader = cmd.ExecuteReader(CommandBehavior.SchemaOnly)
            schemaTable = dataReader.GetSchemaTable
        Finally
            cn.Close()
        End Try
        dataReader.Close()

        Dim row As DataRow

        Dim result As String = "CREATE TABLE " & table & " (" & vbCrLf

        For Each row In schemaTable.Rows
            Dim colDataType As String = CStr(row("DataTypeName"))
            If colDataType = "nvarchar" OrElse colDataType = "varchar" Then
                ' An nvarchar column of size 50 becomes "nvarchar(50)", while an nvarchar(max)
                ' column reports Integer.MaxValue as its size and becomes "nvarchar(max)".
                colDataType += "(" & If(CInt(row("ColumnSize")) = Integer.MaxValue, "max", row("ColumnSize")) & ")"
            End If

            Dim colNull As String
            If CBool(row("AllowDBNull")) Then
                colNull = "NULL"
            Else
                colNull = "NOT NULL"
            End If

            Dim colName As String = CStr(row("ColumnName"))
            ' Only a column named exactly "Encryption" is wrapped in double quotes; every other
            ' name is written unquoted.
            If colName = "Encryption" Then colName = """Encryption"""

            result += vbTab & colName & " " & colDataType & "," & vbCrLf
        Next row

        If schemaTable.Rows.Count <> 0 Then
            ' Strips the three characters of the last column's trailing comma and line break; with
            ' no columns this would instead cut "(" and the line break from the header line, hence
            ' the row-count guard.
            result = result.Remove(result.Length - Len("," & vbCrLf), Len("," & vbCrLf))
        End If

        Return result & vbCrLf & ")"

    End Function

    ''' <summary>
    ''' Mode=Share Deny None lets other processes open the same database file, and the system
    ''' database is the workgroup file used to check the user and password.
    ''' </summary>
    Public Function GetJetConnectionString(ByVal dataBase As String, ByVal systemDataBase As String, ByVal userName As String, ByVal passWord As String) As String
        Return "Provider=Microsoft.Jet.OLEDB.4.0;Password=" & passWord & ";User ID=" & userName & ";Data Source=" & dataBase & ";Mode=Share Deny None;Jet OLEDB:System database=" & systemDataBase
    End Function

    ''' <summary>
    ''' Opens the given connection and, when a table name is given, also runs a select on it so that
    ''' a missing or unreadable table fails; any exception becomes the returned message text.
    ''' </summary>
    Public Function TestSQLConnection(ByVal cn As OleDb.OleDbConnection, Optional ByVal tb As String = "") As String
        Cursor.Current = Cursors.WaitCursor
        Try
            cn.Open()
            If tb <> "" Then
                Dim cm As New OleDb.OleDbCommand("Select * From " & tb, cn)
                cm.ExecuteNonQuery()
            End If
            Return "Connection OK!"
        Catch ex As Exception
            Return "Connection failed: " & vbCrLf & vbCrLf & ex.Message
        End Try
    End Function

    Public Function GetADONetFields(ByVal cn As OleDb.OleDbConnection, ByVal table As String) As ArrayList
        Dim fields As New ArrayList
        Cursor.Current = Cursors.WaitCursor
        Dim dt As DataTable
        Try
            cn.Open()
            ' The restriction array is ordered catalog, schema, table, column, so only the table
            ' name filters the column rows.
            dt = cn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, table, Nothing})

            For Each row As DataRow In dt.Rows
                fields.Add(row("COLUMN_NAME"))
            Next

        Catch

        End Try

        ' Errors are swallowed, so the list holds the names gathered before any failure, possibly
        ' none.
        Return fields
    End Function


    Public Function GetSQLServerList() As String()
        Dim henv As Integer
        Dim hdbc As Integer
        Dim result As Integer
        ' The native call writes into this buffer, so it is pre-filled to 1024 characters and its
        ' length is passed as the maximum.
        Dim OutConnect As String = New String(Chr(0), 1024)
        Dim InConnect As String = "DRIVER=SQL Server"

        Cursor.Current = Cursors.WaitCursor

        result = SQLAllocEnv(henv)
        result = SQLAllocConnect(henv, hdbc)
        ' With only a DRIVER key in the input, the browse call answers with a connection string
        ' listing the choices for the missing keys, the server names among them in braces.
        result = SQLBrowseConnect(hdbc, InConnect, Len(InConnect), OutConnect, Len(OutConnect), 0)
        result = SQLDisconnect(hdbc)
        result = SQLFreeConnect(hdbc)
        result = SQLFreeEnv(henv)

        Cursor.Current = Cursors.Arrow

        Dim rgx As Regex
        rgx = New Regex(".*{(.*)}.*")
        ' The leading greedy ".*" makes the match take the text between the last '{' and the last
        ' '}': "A={x};B={s1,s2}" gives "s1,s2".
        OutConnect = rgx.Match(OutConnect).Groups(1).Value()

        If OutConnect <> "" Then
            Dim servers() As String = OutConnect.Split(","c)
            ' Only a first entry of "(local)" is replaced, by the computer name read from the
            ' registry; the other entries stay as returned.
            If servers(0) = "(local)" Then servers(0) = Common.RegQuickRead(Microsoft.Win32.RegistryHive.LocalMachine, "SYSTEM\CurrentControlSet\Control\ComputerName\ActiveComputerName", "ComputerName", "")
            Return servers
        Else
            ' No brace group in the output gives an empty array rather than Nothing.
            Return New String() {}
        End If

    End Function

    ''' <summary>
    ''' ToUniversalTime on the local Now yields a value of kind Utc, so the "o" format writes ISO
    ''' 8601 text ending in "Z".
    ''' </summary>
    Public Function NowIso() As String
        Dim appTime As Date
        'hack for "unspecified" timezones
        appTime = Now()
        appTime = appTime.ToUniversalTime
        Return appTime.ToString("o") ' requires .NET Framework 3.0 or higher for "o"
    End Function

    ''' <summary>
    ''' Splits at the first separator and trims both sides: "12 - Apples" finds "-" at 3, giving key
    ''' "12" and value "Apples".
    ''' </summary>
    Public Function GetKeyValueFromString(Input As String, Optional Separator As String = "-") As KeyValuePair(Of String, String)

        Dim retVal As KeyValuePair(Of String, String)

        'Try to get a Key & Value pair from a string (for ComboBoxes mostly).

        Dim pos As Integer = Input.IndexOf(Separator)

        ' The value skips exactly one character after pos; without any separator the default pair,
        ' with Nothing for key and value, is returned.
        If pos <> -1 Then
            retVal = New KeyValuePair(Of String, String)(Left(Input, pos).Trim, Right(Input, Input.Length - pos - 1).Trim)
        End If

        Return retVal

    End Function


    ''' <summary>
    ''' Nothing and DBNull give ""; a value CStr cannot convert also gives "" through the Catch.
    ''' </summary>
    Public Function SafeNull(s As Object) As String
        Try
            If s Is Nothing OrElse TypeOf s Is DBNull Then : Return ""
            Else : Return CStr(s)
            End If
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Only a boxed Guid survives the cast; Nothing, DBNull or any value that fails the cast yields
    ''' Guid.Empty.
    ''' </summary>
    Public Function SafeGuid(ByVal s As Object) As Guid
        Try
            If s Is Nothing OrElse TypeOf s Is DBNull Then : Return Guid.Empty
            Else : Return CType(s, Guid)
            End If
        Catch
            Return Guid.Empty
        End Try
    End Function


    Public Function SafeInt(ByVal o As Object) As Integer
        Return SafeNullInt(o)
    End Function

    Public Function SafeLong(ByVal o As Object) As Long
        Try

            ' The text must pass IsNumericNoEx before CLng runs; a value that still fails or
            ' overflows the conversion gives 0.
            If TypeOf o Is DBNull OrElse o Is Nothing OrElse Not IsNumericNoEx(CStr(o)) Then : Return 0
            Else : Return CLng(o)
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function SafeNullInt(ByVal o As Object) As Integer
        Try
            ' "12.5" passes the text check and CInt rounds it to 12, to the nearest even number;
            ' "abc" fails the check and gives 0, as does an overflow caught below.
            If TypeOf o Is System.DBNull OrElse o Is Nothing OrElse Not IsNumericNoEx(CStr(o)) Then : Return 0
            Else : Return CInt(o)
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Accepts "true" or "false" in any case, and otherwise text made only of digits once the
    ''' leading minus signs and every dot are removed: "-1.5" becomes "15" and is accepted, "1e5" is
    ''' rejected.
    ''' </summary>
    Public Function IsNumericNoEx(ByVal s As String) As Boolean
        If s = "" Then Return False
        If SafeNull(s).ToLower = "true" OrElse SafeNull(s).ToLower = "false" Then Return True
        s = s.TrimStart("-"c)
        s = s.Replace(".", "")
        For Each c As Char In s
            If Asc(c) < 48 OrElse Asc(c) > 57 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Unlike SafeNullInt, there is no text pre-check here; any value CDbl cannot convert gives 0
    ''' through the Catch.
    ''' </summary>
    Public Function SafeDouble(ByVal o As Object) As Double
        Try
            If TypeOf o Is DBNull OrElse o Is Nothing Then : Return 0
            Else : Return CDbl(o)
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function SafeDate(ByVal o As Object, Optional ByVal Format As String = Nothing, Optional ByVal DefaultDate As String = "2035-12-31 23:59:59") As DateTime
        Return SafeNullDate(o, Format, DefaultDate)
    End Function

    ''' <summary>
    ''' Nothing or DBNull, and any value that fails to convert, give CDate(DefaultDate); without
    ''' Format, CDate parses with the current culture, and with Format, ParseExact requires exactly
    ''' that pattern under CultureUS.
    ''' </summary>
    Public Function SafeNullDate(ByVal o As Object, Optional ByVal Format As String = Nothing, Optional ByVal DefaultDate As String = "2035-12-31 23:59:59") As DateTime

        Try
            If TypeOf o Is DBNull OrElse o Is Nothing Then : Return CDate(DefaultDate)
            ElseIf Format Is Nothing Then
                Return CDate(o)
            Else
                Return Date.ParseExact(CStr(o), Format, CultureUS)
            End If
        Catch ex As Exception
            Return CDate(DefaultDate)
        End Try

        'NOTE Galdero dates are formatted "YYMMDD" - Need to strip the time off of readerTime or format to dd-MMM-yyyy before passing into CDate!


    End Function

    ''' <summary>
    ''' Doubles each single quote so the text can sit inside a quoted SQL literal: "O'Neil" becomes
    ''' "O''Neil"; Nothing stays Nothing.
    ''' </summary>
    Public Function EscapeSQL(s As String) As String
        If s Is Nothing Then : Return Nothing
        Else
            s = s.Replace("'", "''")
            Return s
        End If
    End Function

    ''' <summary>
    ''' Get SQL Server data type string from ADO.NET provider type constant.
    ''' </summary>
    ''' <remarks>
    ''' WARNING: this maps a limited number of constant.
    ''' </remarks>
    ''' <param name="intProviderType"></param>
    ''' <returns></returns>
    Public Function GetSqlDataType(ByVal intProviderType As Integer) As String
        ' Any code not listed gives "", and both 200 and 202 give "nvarchar".
        Select Case intProviderType
            Case 128 : Return "binary"
            Case 11 : Return "bit"
            Case 129 : Return "char"
            Case 135 : Return "datetime"
            Case 131 : Return "decimal"
            Case 5 : Return "float"
            Case 205 : Return "image"
            Case 3 : Return "int"
            Case 6 : Return "money"
            Case 130 : Return "nchar"
            Case 203 : Return "ntext"
            Case 202, 200 : Return "nvarchar"
            Case 4 : Return "real"
            Case 2 : Return "smallint"
            Case 201 : Return "text"
            Case 17 : Return "tinyint"
            Case 72 : Return "uniqueidentifier"
            Case 204 : Return "varbinary"
            Case Else : Return ""
        End Select
    End Function

End Module
